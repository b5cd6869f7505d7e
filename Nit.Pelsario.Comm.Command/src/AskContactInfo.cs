using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("DBC96E79-7AA6-46e5-8710-3E30BC5444E2"), ClassInterface(ClassInterfaceType.AutoDual)]
	public class AskContactInfo : ContactInfo, IMessage, IParse
	{
		public AskContactInfo()
		{
			// FT
			FieldFT = (byte)FieldFTEnum.Ask;

			// FC
			FieldFC = new Byte[2];
			FieldFC[0] = 0xf0;
			FieldFC[1] = 0x08;

			// PD
			FieldPD = new Byte[1];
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
			return new AskContactInfo();
		}

		/// <summary>
		/// Retourne une description de l'objet.
		/// </summary>
		/// <returns>Retourne une string.</returns>
		[DispId(61)]
		public new string ToString()
		{
			return "AskContactInfo";
		}
		#endregion
	}
}
