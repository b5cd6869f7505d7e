using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("F9D7B6C6-A651-4d31-A572-045C84BCB071"), ClassInterface(ClassInterfaceType.AutoDual)]
	public class AskContactInfoEx : ContactInfo, IMessage, IParse
	{
		public AskContactInfoEx()
		{
			// FT
			FieldFT = (byte)FieldFTEnum.Ask;

			// FC
			FieldFC = new Byte[2];
			FieldFC[0] = 0xf0;
			FieldFC[1] = 0x08;

			// PD
			FieldPD = new Byte[1];
			FieldPD[0] = 0x02;

			InitAsk();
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
			return new AskContactInfoEx();
		}

		/// <summary>
		/// Retourne une description de l'objet.
		/// </summary>
		/// <returns>Retourne une string.</returns>
		[DispId(61)]
		public new string ToString()
		{
			return "AskContactInfoEx";
		}
		#endregion
	}
}
