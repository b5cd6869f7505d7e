using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("A5542E43-2167-4954-9F88-2C201962B20A"), ClassInterface(ClassInterfaceType.AutoDual)]
	public class ExecuteTelephoneCountry : TelephoneCountry, IMessage, IParse
	{
		public ExecuteTelephoneCountry()
		{
			// FT
			FieldFT = (byte)FieldFTEnum.Execute;

			// FC
			FieldFC = new Byte[2];
			FieldFC[0] = 0xf0;
			FieldFC[1] = 0x0b;

			// PD
			FieldPD = new Byte[1];
			FieldPD[0] = 0x02;
		}

		/// <summary>
		/// Constructeur
		/// </summary>
		public ExecuteTelephoneCountry(ushort telephone_country)
		{
			// FT
			FieldFT = (byte)FieldFTEnum.Execute;

			// FC
			FieldFC = new Byte[2];
			FieldFC[0] = 0xf0;
			FieldFC[1] = 0x0b;

			// PD
			FieldPD = new Byte[1];
			FieldPD[0] = 0x02;

			Init(telephone_country);
		}

		private ExecuteTelephoneCountry(TelephoneCountry tc): base(tc) {}

		#region IMessage Membres

		/// <summary>
		/// Clone l'objet,
		/// le nouvel objet retourné est équivalent à this.
		/// </summary>
		/// <returns>Retourne un IMessage.</returns>
		[DispId(60)]
		public new IMessage Clone()
		{
			return new ExecuteTelephoneCountry(telephonecountry);
		}

		/// <summary>
		/// Retourne une description de l'objet.
		/// </summary>
		/// <returns>Retourne une string.</returns>
		[DispId(61)]
		public new string ToString()
		{
			return "ExecuteTelephoneCountry";
		}
		#endregion
	}
}
