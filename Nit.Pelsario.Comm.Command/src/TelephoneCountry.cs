using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("84A2AFE7-61B1-43c8-9AB6-88D422E0C54D")]
	public class TelephoneCountry : Message, IMessage, IParse
	{
		#region Data
		/// <summary>Code du pais</summary>
		[DispId(40)]
		public ushort		telephonecountry;
		#endregion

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
				if ((value != null) && (value.Length >= 2))
				{
					byte[] buff = new byte[2];
					buff[1] = value[0];
					buff[0] = value[1];
					telephonecountry = BitConverter.ToUInt16(buff, 0);
				}
			}
		}

		#endregion

		/// <summary>
		/// Constructeur par defaut.
		/// </summary>
		public TelephoneCountry() 
		{
		}

		protected TelephoneCountry(TelephoneCountry tc)
		{
			this.FieldFT = tc.FieldFT;
			this.FieldFC = tc.FieldFC;
			this.FieldPD = tc.FieldPD;
			this.FieldINFO = tc.FieldINFO;
			this.FieldFCS = tc.FieldFCS;
		}

		/// <summary>
		/// Constructeur
		/// </summary>
		[DispId(50)]
		public void Init(ushort telephone_country)
		{
			telephonecountry = telephone_country;
			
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

		#region IMessage Membres

		/// <summary>
		/// Clone l'objet,
		/// le nouvel objet retourné est équivalent à this.
		/// </summary>
		/// <returns>Retourne un IMessage.</returns>
		[DispId(53)]
		public new IMessage Clone()
		{
			return new TelephoneCountry(this);
		}

		/// <summary>
		/// Retourne une description de l'objet.
		/// </summary>
		/// <returns>Retourne une string.</returns>
		[DispId(54)]
		public new string ToString()
		{
			return "TelephoneCountry";
		}
		#endregion

		protected void UpdateFieldINFO()
		{
			if (FieldFT == (byte)FieldFTEnum.Ask)
				base.FieldINFO = null;
			else
			{
				base.FieldINFO = new byte[2];
				base.FieldINFO[0] = (byte)(telephonecountry >> 8);
				base.FieldINFO[1] = (byte)telephonecountry;
			}

			CalculateFCS();
		}
	}
}
