using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("60BB6CA1-CCD7-47b4-B87D-9350B44A95C8"), ClassInterface(ClassInterfaceType.AutoDual)]
	public class ExecuteThermoInfo : ThermoInfo, IMessage, IParse
	{
		public ExecuteThermoInfo()
		{
			// FT
			FieldFT = (byte)FieldFTEnum.Execute;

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
		public ExecuteThermoInfo(byte id_zone, byte probe_address, byte control_unit_address, DeviceTypeEnum device_type, ushort text)
		{
			// FT
			FieldFT = (byte)FieldFTEnum.Execute;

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

		private ExecuteThermoInfo(ThermoInfo ti) : base(ti) {}

		// IMessage Members

		/// <summary>
		/// Clone l'objet,
		/// le nouvel objet retourné est équivalent à this.
		/// </summary>
		/// <returns>Retourne un IMessage.</returns>
		[DispId(60)]
		public new IMessage Clone()
		{
			return new ExecuteThermoInfo(this.Id_zone, this.Probe_address, this.Control_Unit_address, this.DeviceType, this.Text);
		}

		/// <summary>
		/// Retourne une description de l'objet.
		/// </summary>
		/// <returns>Retourne une string.</returns>
		[DispId(61)]
		public new string ToString()
		{
			return "ExecuteThermoInfo";
		}
	}
}
