/*
 * Holds a zone's probe and control-unit record and converts it to and from a 6-byte message
 * payload. Assigning FieldINFO decodes bytes into the public fields. Init and InitAsk encode them
 * through UpdateFieldINFO, whose layout depends on FieldFT and FieldPD, which the derived
 * constructor sets beforehand.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("AD2464EB-CDF4-415d-A84F-034F49698513")]
	public class ThermoInfo : Message, IMessage, IParse
	{
		[DispId(40)]
		public byte Id_zone;

		[DispId(41)]
		public byte Probe_address;

		[DispId(42)]
		public byte Control_Unit_address;

		[DispId(43)]
		public DeviceTypeEnum DeviceType;

		[DispId(44)]
		public UInt16 Text;

		#region Properties

		[DispId(49)]
		public new byte[] FieldINFO
		{
			get
			{
				return base.FieldINFO;
			}
			set
			{
				base.FieldINFO = value;

				// Evenement
				if ((value != null) && (value.Length >= 1))
				{
					Id_zone = value[0];
					// A payload of 1 to 5 bytes updates only Id_zone, while 6 or more updates
					// every field. The byte at index 3 is cast straight to DeviceTypeEnum.
					if (value.Length >= 6)
					{
						Byte[] ptTemp = new Byte[2];
						
						Probe_address = value[1];
						Control_Unit_address = value[2];
						DeviceType = (DeviceTypeEnum)value[3];
						ptTemp[1] = value[4];
						ptTemp[0] = value[5];
						// Bytes 4 and 5 are read high then low on a little-endian host: 0x00, 0xC8
						// gives 200.
						Text = BitConverter.ToUInt16(ptTemp, 0);
					}
				}
			}
		}

		#endregion

		public ThermoInfo()
		{
		}

		/// <summary>
		/// Shares array references with ti and re-decodes the fields through the FieldINFO setter.
		/// </summary>
		protected ThermoInfo(ThermoInfo ti)
		{
			this.FieldFT = ti.FieldFT;
			this.FieldFC = ti.FieldFC;
			this.FieldPD = ti.FieldPD;
			this.FieldINFO = ti.FieldINFO;
			this.FieldFCS = ti.FieldFCS;
		}

		/// <summary>
		/// Constructeur
		/// </summary>
		[DispId(50)]
		public void Init(byte id_zone, byte probe_address, byte control_unit_address, DeviceTypeEnum device_type, UInt16 text)
		{
			Id_zone		= id_zone;
			Probe_address = probe_address;
			Control_Unit_address = control_unit_address;
			DeviceType = device_type;
			Text = text;
			
			UpdateFieldINFO();
		}

		/// <summary>
		///  Constructeur pour un ask
		/// </summary>
		[DispId(51)]
		public void InitAsk()
		{
			UpdateFieldINFO();
		}

		// IMessage Members

		/// <summary>
		/// Clone l'objet,
		/// le nouvel objet retourné est équivalent à this.
		/// </summary>
		/// <returns>Retourne un IMessage.</returns>
		[DispId(53)]
		public new IMessage Clone()
		{
			return new ThermoInfo(this);
		}

		/// <summary>
		/// Retourne une description de l'objet.
		/// </summary>
		/// <returns>Retourne une string.</returns>
		[DispId(54)]
		public new string ToString()
		{
			return "ThermoInfo";
		}

		protected void UpdateFieldINFO()
		{
			if (FieldFT == (byte)FieldFTEnum.Ask)
			{
				Byte[] buff = new Byte[2];
				buff[1] = 0;
				// In an Ask frame, a nonzero first PD byte sends only Id_zone, and zero sends no
				// payload.
				buff[0] = FieldPD[0];
				if (BitConverter.ToUInt16(buff, 0) >= 1)
				{
					base.FieldINFO = new Byte[1];
					base.FieldINFO[0] = Id_zone;
				}
				else
					base.FieldINFO = null;
			}
			else
			{
				base.FieldINFO = new Byte[6];
				base.FieldINFO[0] = Id_zone;
				base.FieldINFO[1] = Probe_address;
				base.FieldINFO[2] = Control_Unit_address;
				base.FieldINFO[3] = (byte)DeviceType;
				base.FieldINFO[4] = (byte)(Text >> 8);
				base.FieldINFO[5] = (byte)Text;
			}

			// Called after base.FieldINFO is replaced so the frame check covers the new payload.
			CalculateFCS();
		}
	}
}
