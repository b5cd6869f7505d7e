using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("04143906-1D28-4c95-B08D-D7DDFAB8DF67"), ClassInterface(ClassInterfaceType.AutoDual)]
	public class ResponseThermoInfo : ThermoInfo, IMessage, IParse
	{
		public ResponseThermoInfo()
		{
			// FT
			FieldFT = (byte)FieldFTEnum.Response;

			// FC
			FieldFC = new Byte[2];
			FieldFC[0] = 0xf0;
			FieldFC[1] = 0x03;

			// PD
			FieldPD = new Byte[3];
			FieldPD[0] = 0x05;
			FieldPD[1] = 0x00;
			FieldPD[2] = 0x06;
		}

		/// <summary>
		/// Constructeur
		/// </summary>
		public ResponseThermoInfo(byte id_zone, byte probe_address, byte control_unit_address, DeviceTypeEnum device_type, ushort text)
		{
			// FT
			FieldFT = (byte)FieldFTEnum.Response;

			// FC
			FieldFC = new Byte[2];
			FieldFC[0] = 0xf0;
			FieldFC[1] = 0x03;

			// PD
			FieldPD = new Byte[3];
			FieldPD[0] = 0x05;
			FieldPD[1] = 0x00;
			FieldPD[2] = 0x06;

			Init(id_zone, probe_address, control_unit_address, device_type, text);
		}

		private ResponseThermoInfo(ThermoInfo ti): base(ti) {}

		// IMessage Members

		/// <summary>
		/// Clone l'objet,
		/// le nouvel objet retourné est équivalent à this.
		/// </summary>
		/// <returns>Retourne un IMessage.</returns>
		[DispId(60)]
		public new IMessage Clone()
		{
			return new ResponseThermoInfo(this.Id_zone, this.Probe_address, this.Control_Unit_address, this.DeviceType, this.Text);
		}

		/// <summary>
		/// Retourne une description de l'objet.
		/// </summary>
		/// <returns>Retourne une string.</returns>
		[DispId(61)]
		public new string ToString()
		{
			return "ResponseThermoInfo";
		}
	}
}
