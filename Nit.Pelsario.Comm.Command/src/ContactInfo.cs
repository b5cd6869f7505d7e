/*
 * Holds one contact record and converts it to and from a message's byte payload. Assigning
 * FieldINFO decodes bytes into the public fields. Init and InitAsk go the other way through
 * UpdateFieldINFO. The derived constructor must set FieldFT and FieldPD first, because
 * UpdateFieldINFO chooses the layout from them.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("7E74593B-0971-43df-9151-F99725A8CBFD")]
	public class ContactInfo : Message, IMessage, IParse
	{
		#region Data

		/// <summary>Local Index</summary>
		[DispId(40)]
		public ushort		LocalIndex;
		
		/// <summary>General Index</summary>
		[DispId(41)]
		public ushort		GenIndex;
		
		/// <summary>User Index</summary>
		[DispId(42)]
		public ushort		UserIndex;
		
		/// <summary>Name Index</summary>
		[DispId(43)]
		public ushort		NameIndex;

		/// <summary>Public Number</summary>
		[DispId(48)]
		public byte		PublicNumber;
		
		/// <summary>Type Number</summary>
		[DispId(44)]
		public byte		TypeNumber;
		
		/// <summary>Pointer on a buffer</summary>
		[DispId(45)]
		public byte[]	ContactNumber;
		
		/// <summary>Ringtone Index</summary>
		[DispId(46)]
		public byte		RingtoneIndex;
		
		/// <summary>Picture Index</summary>
		[DispId(47)]
		public byte		PictureIndex;

		#endregion

		#region Properties

		/// <summary>
		/// Hides the base property so that every assignment made through this type also decodes the
		/// payload into the public fields. Writing base.FieldINFO stores the bytes without decoding
		/// them.
		/// </summary>
		[DispId(52)]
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
					// Only two lengths decode. Exactly 2 bytes carry just LocalIndex, and 60 or
					// more carry the full record. Lengths 1 and 3 to 59 keep the bytes but leave
					// every field unchanged.
					if (value.Length == 2)
					{
						byte[] buff = new byte[2];
						buff[1] = value[0];
						buff[0] = value[1];
						// The two bytes are swapped into buff so that, on a little-endian host,
						// the first byte is the high one: 0x01, 0x2C gives 300.
						LocalIndex = BitConverter.ToUInt16(buff, 0);
					}
					else if (value.Length >= 60)
					{
						byte[] buff = new byte[2];
						buff[1] = value[0];
						buff[0] = value[1];
						LocalIndex = BitConverter.ToUInt16(buff, 0);
						buff[1] = value[2];
						buff[0] = value[3];
						GenIndex = BitConverter.ToUInt16(buff, 0);
						buff[1] = value[4];
						buff[0] = value[5];
						UserIndex = BitConverter.ToUInt16(buff, 0);
						buff[1] = value[6];
						buff[0] = value[7];
						NameIndex = BitConverter.ToUInt16(buff, 0);
						PublicNumber = value[8];
						TypeNumber = value[9];
						// Bytes 10 to 57 are copied into a new 48-byte array, and any bytes past
						// index 59 are ignored.
						ContactNumber = new Byte[48];
						for (int i = 10; i < 58; i++)
							ContactNumber[i - 10] = value[i];
						RingtoneIndex = value[58];
						PictureIndex = value[59];
					}
				}
			}
		}

		#endregion

		/// <summary>
		/// Constructeur par defaut.
		/// </summary>
		public ContactInfo() 
		{
		}

		/// <summary>
		/// Copies array references, so the copy shares its FC, PD and FCS arrays with ci. Assigning
		/// FieldINFO here runs the decoding setter, which refills the fields.
		/// </summary>
		protected ContactInfo(ContactInfo ci)
		{
			this.FieldFT = ci.FieldFT;
			this.FieldFC = ci.FieldFC;
			this.FieldPD = ci.FieldPD;
			this.FieldINFO = ci.FieldINFO;
			this.FieldFCS = ci.FieldFCS;
		}

		/// <summary>
		/// Constructeur
		/// </summary>
		[DispId(53)]
		public void Init(ushort localindex, ushort genindex, ushort userindex, ushort nameindex, byte publicnumber, byte typenumber, ref byte[] contactnumber, byte ringtoneindex, byte pictureindex)
		{
			LocalIndex = localindex;
			GenIndex = genindex;
			UserIndex = userindex;
			NameIndex = nameindex;
			PublicNumber = publicnumber;
			TypeNumber = typenumber;
			ContactNumber = contactnumber;
			RingtoneIndex = ringtoneindex;
			PictureIndex = pictureindex;
			// ContactNumber keeps a reference to the caller's array. FieldFT must already be set,
			// because it chooses the layout.
			UpdateFieldINFO();
		}

		/// <summary>
		///  Constructeur pour un ask
		/// </summary>
		[DispId(54)]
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
		[DispId(55)]
		public new IMessage Clone()
		{
			return new ContactInfo(this);
		}

		/// <summary>
		/// Retourne une description de l'objet.
		/// </summary>
		/// <returns>Retourne une string.</returns>
		[DispId(56)]
		public new string ToString()
		{
			return "ContactInfo";
		}
		#endregion

		protected void UpdateFieldINFO()
		{
			if (FieldFT == (byte)FieldFTEnum.Ask)
			{
				Byte[] buff = new Byte[2];
				buff[1] = 0;
				// FieldPD must hold at least one byte. Only its first byte is read: 0 gives no
				// payload, and 1 to 255 give the 2-byte LocalIndex.
				buff[0] = FieldPD[0];
				if (BitConverter.ToUInt16(buff, 0) >= 1)
				{
					base.FieldINFO = new byte[2];
					base.FieldINFO[0] = (byte)(LocalIndex >> 8);
					base.FieldINFO[1] = (byte)LocalIndex;
				}
				else
					base.FieldINFO = null;
			}
			else
			{
				base.FieldINFO = new byte[60];
				base.FieldINFO[0] = (byte)(LocalIndex >> 8);
				base.FieldINFO[1] = (byte)LocalIndex;
				base.FieldINFO[2] = (byte)(GenIndex >> 8);
				base.FieldINFO[3] = (byte)GenIndex;
				base.FieldINFO[4] = (byte)(UserIndex >> 8);
				base.FieldINFO[5] = (byte)UserIndex;
				base.FieldINFO[6] = (byte)(NameIndex >> 8);
				base.FieldINFO[7] = (byte)NameIndex;
				base.FieldINFO[8] = PublicNumber;
				base.FieldINFO[9] = TypeNumber;
				if (ContactNumber != null)
				{
					// A shorter number leaves zeros up to byte 57, and a longer one is cut at 48
					// bytes.
					for (int i = 0; i < 48 && i < ContactNumber.Length; i++)
						base.FieldINFO[i+10] = ContactNumber[i];
				}
				base.FieldINFO[58] = RingtoneIndex;
				base.FieldINFO[59] = PictureIndex;
			}

			// Runs after the payload is rebuilt so the frame check sees the new bytes.
			CalculateFCS();
		}
	}
}
