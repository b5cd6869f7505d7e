using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.ByteArrayEditor;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Type d'addressage :
	/// - Centrale avec Adresse (avec retour état de 2 octets)
	/// - Centrale fixe ou autonome (avec retour d'état 1 octet)
	/// - Sonde au sol à 99 zones/étage ou sonde à 4 zones de context.
	/// - Sonde externe
	/// </summary>
	public enum DeviceTypeEnum
	{
		/// <summary>
		/// Version 99 zone
		/// </summary>
		Probe99Zones = 0,

		/// <summary>
		/// Version avec 4 zones de context.
		/// </summary>
		Probe4Zones,

		/// <summary>
		/// Version avec 1 octet d'état
		/// </summary>
		ControlUnit,

		/// <summary>
		/// Version avec des adresses
		/// </summary>
		AddressedControlUnit,

		/// <summary>
		/// Sonde externe
		/// </summary>
		ExternalProbe,

		/// <summary>
		/// No device
		/// </summary>
		None = 0xFF
	}

	/// <summary>
	/// Type de destination
	/// </summary>
	public enum AddressTypeEnum
	{
		/// <summary>
		/// Generic message for all device
		/// </summary>
		PF = 0x00,

		/// <summary>
		/// Message destiné à l'automate générique
		/// </summary>
		GEN = 0x0D,

		/// <summary>
		/// Message destiné à l'automate ambiance.
		/// </summary>
		AMB = 0x0E,

		/// <summary>
		/// Destination not known
		/// </summary>
		Unknown = 0xFF
	}

	/// <summary>
	/// Type de module raccordé sur la centrale
	/// </summary>
	/// <remarks>Adresse de l'automate dans le kit HTF</remarks>
	public enum TechnicalTypeEnum
	{
		/// <summary>
		/// Generic protocole over RTC.
		/// </summary>
		/// <remarks>
		/// Adresse gérée par la centrale.
		/// </remarks>
		GenericType = 0x00,

		/// <summary>
		/// Condensation (0x01).
		/// </summary>
		GasLeak = 0x01,

		/// <summary>
		/// Congelation (0x02)
		/// </summary>
		Freezer = 0x02,

		/// <summary>
		/// Alarme à eau (0x03)
		/// </summary>
		Flood = 0x03,

		/// <summary>
		/// Alarme SOS (0x04)
		/// </summary>
		EmergencyCall = 0x04,

		/// <summary>
		/// Incendie (0x05)
		/// </summary>
		Fire = 0x05,

		/// <summary>
		/// Tele-surveillance (0x06)
		/// </summary>
		Telerescue = 0x06,

		/// <summary>
		/// Alarm zone (0x07)
		/// </summary>
		AlarmZone = 0x07
	}

	/// <summary>
	/// Frame type (FT)
	/// </summary>
	public enum FieldFTEnum : byte
	{
		Execute = 0x7D,
		Ask = 0x7E,
		Response = 0x7F
	}

	/// <summary>
	/// Firmware validation
	/// </summary>
	[Guid( "94BD231C-C75D-42f5-BD96-2441184D5C16" )]
	public delegate bool OnValidate( byte ft, byte [] fc, byte [] pd );

	/// <summary>
	/// Base interface of messages.
	/// </summary>
	[Guid( "A98BE67E-E6AD-43bb-8B0C-D2EA2C6BE542" )]
	public interface IParse
	{
		/// <summary>
		/// Message type
		/// T = 0x10 (ACK) 
		/// T = 0x20 (Response)  
		/// T = 0x21 (Response Load)
		/// T = 0x61 (Ordre / Order)
		/// T = 0x62 (Absence détectée / Absence found)   
		/// T = 0x63 (Alarme préventive / Preventive alarm)  
		/// T = 0x64 (Vigilance)  
		/// T = 0x65 ( Confort / Confort)
		/// T = 0x66 (Maintenance)  
		/// T = 0x67 (Autodiagnostic / Autotest)  
		/// T = 0xA1 (Défaut Sonde / Defect probe found) 
		/// T = 0xA2 (Défaut Secteur / Utility failure)
		/// T = 0xA3 (Défaut technique / Defect found)
		/// </summary>
		[DispId( 1 )]
		byte FieldFT { get; set; }

		/// <summary>
		/// Address information.
		/// </summary>
		/// <remarks>
		/// FA = 0x00 (pour toutes les centrales thermo)  
		/// FA = 0x0D (pour les centrales thermo Automate générique (Gaz))  
		/// FA = 0x0E (pour les centrales thermo Ambiance (incendie))
		/// </remarks>
		[DispId( 2 )]
		byte [] FieldFC { get; set; }

		/// <summary>
		/// Value of information.
		/// </summary>
		[DispId( 3 )]
		byte [] FieldPD { get; set; }
	}

	/// <summary>
	/// Base interface of messages.
	/// </summary>
	[Guid( "F7A0EC1B-3CBA-4891-B2BC-47BC47EBE4CB" )]
	public interface IMessage : IParse
	{
		/// <summary>
		/// Copy/Clone information about message from byte array.
		/// </summary>
		/// <remarks>
		/// Field don't contain ByPassing and SOM.
		/// </remarks>
		[DispId( 4 )]
		byte [] FieldINFO { get; set; }

		/// <summary>
		/// Verification information.
		/// </summary>
		[DispId( 5 )]
		byte [] FieldFCS { get; set; }

		/// <summary>
		/// Convert this instance to a string.
		/// </summary>
		[DispId( 6 )]
		new string ToString();

		/// <summary>
		/// Convert this instance to a byte array.
		/// </summary>
		[DispId( 7 )]
		byte [] ToByteArray();

		/// <summary>
		/// Clone the current instance.
		/// </summary>
		[DispId( 8 )]
		IMessage Clone();

		/// <summary>
		/// Firmware validation.
		/// </summary>
		/// <remarks>True si cette trame dans laissard passé par ce firmware</remarks>
		[DispId( 9 )]
		OnValidate Validate { get; set; }
	}

	[Guid( "C21FEBD1-4B7A-4b31-AC55-BD6ED291BEC3" )]
	public interface IMessageSoft : IMessage
	{
		/// <summary>
		/// Firmware validation.
		/// </summary>
		/// <remarks>True si cette trame dans laissard passé par ce firmware</remarks>
		[DispId( 40 )]
		bool IsValid( byte [] pd );
		
		[DispId( 41 )]
		IMessage Clone( byte [] pd );
	}
}
