using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("6DD67FAB-D479-4d5d-AAEE-76F717077F16"), ClassInterface(ClassInterfaceType.AutoDual)]
	public class AskThermoInfo : ThermoInfo, IMessage, IParse
	{
		public AskThermoInfo()
		{
			// FT
			FieldFT = (byte)FieldFTEnum.Ask;

			// FC
			FieldFC = new Byte[2];
			FieldFC[0] = 0xf0;
			FieldFC[1] = 0x03;

			// PD
			FieldPD = new Byte[1];
			FieldPD[0] = 0x01;

			InitAsk();
		}

		// IMessage Members

		/// <summary>
		/// Clone l'objet,
		/// le nouvel objet retourné est équivalent à this.
		/// </summary>
		/// <returns>Retourne un IMessage.</returns>
		[DispId(60)]
		public new IMessage Clone()
		{
			return new AskThermoInfo();
		}

		/// <summary>
		/// Retourne une description de l'objet.
		/// </summary>
		/// <returns>Retourne une string.</returns>
		[DispId(61)]
		public new string ToString()
		{
			return "AskThermoInfo";
		}
	}
}
