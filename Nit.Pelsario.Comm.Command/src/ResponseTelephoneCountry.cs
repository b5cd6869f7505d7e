using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("4BC47BA4-4795-4450-96BB-53D5CA56F4FB"), ClassInterface(ClassInterfaceType.AutoDual)]
	public class ResponseTelephoneCountry : TelephoneCountry, IMessage, IParse
	{
		public ResponseTelephoneCountry()
		{
			// FT
			FieldFT = (byte)FieldFTEnum.Response;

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
		public ResponseTelephoneCountry(ushort telephone_country)
		{
			// FT
			FieldFT = (byte)FieldFTEnum.Response;

			// FC
			FieldFC = new Byte[2];
			FieldFC[0] = 0xf0;
			FieldFC[1] = 0x0b;

			// PD
			FieldPD = new Byte[1];
			FieldPD[0] = 0x02;

			Init(telephone_country);
		}

		private ResponseTelephoneCountry(TelephoneCountry tc) : base(tc) {}

		#region IMessage Membres

		/// <summary>
		/// Clone l'objet,
		/// le nouvel objet retourné est équivalent à this.
		/// </summary>
		/// <returns>Retourne un IMessage.</returns>
		[DispId(60)]
		public new IMessage Clone()
		{
			return new ResponseTelephoneCountry(telephonecountry);
		}

		/// <summary>
		/// Retourne une description de l'objet.
		/// </summary>
		/// <returns>Retourne une string.</returns>
		[DispId(61)]
		public new string ToString()
		{
			return "ResponseTelephoneCountry";
		}
		#endregion
	}
}
