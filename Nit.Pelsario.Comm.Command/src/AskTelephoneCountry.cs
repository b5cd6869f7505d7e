using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("831F0C64-5B6B-4961-8533-E5F1A08F6906"), ClassInterface(ClassInterfaceType.AutoDual)]
	public class AskTelephoneCountry : TelephoneCountry, IMessage, IParse
	{
		public AskTelephoneCountry()
		{
			// FT
			FieldFT = (byte)FieldFTEnum.Ask;

			// FC
			FieldFC = new Byte[2];
			FieldFC[0] = 0xf0;
			FieldFC[1] = 0x0b;

			// PD
			FieldPD = new Byte[1];
			FieldPD[0] = 0x00;
		}

		#region IMessage Membres

		/// <summary>
		/// Clone l'objet,
		/// le nouvel objet retourné est équivalent à this.
		/// </summary>
		/// <returns>Retourne un IMessage.</returns>
		[DispId(60)]
		public new IMessage Clone()
		{
			return new AskTelephoneCountry();
		}

		/// <summary>
		/// Retourne une description de l'objet.
		/// </summary>
		/// <returns>Retourne une string.</returns>
		[DispId(61)]
		public new string ToString()
		{
			return "AskTelephoneCountry";
		}
		#endregion
	}
}
