using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("EAD10E86-E120-4943-9C14-5BC492B9D10A"), ClassInterface(ClassInterfaceType.AutoDual)]
	public class ExecuteContactInfo : ContactInfo, IMessage, IParse
	{
		public ExecuteContactInfo()
		{
			// FT
			FieldFT = (byte)FieldFTEnum.Execute;

			// FC
			FieldFC = new Byte[2];
			FieldFC[0] = 0xf0;
			FieldFC[1] = 0x08;

			// PD
			FieldPD = new Byte[3];
			FieldPD[0] = 0x05;
			FieldPD[1] = 0x00;
			FieldPD[2] = 0x3c;
		}

		/// <summary>
		/// Constructeur
		/// </summary>
		public ExecuteContactInfo(ushort localindex, ushort genindex, ushort userindex, ushort nameindex, byte publicnumber, byte typenumber, byte[] contactnumber, byte ringtoneindex, byte pictureindex)
		{
			// FT
			FieldFT = (byte)FieldFTEnum.Execute;

			// FC
			FieldFC = new Byte[2];
			FieldFC[0] = 0xf0;
			FieldFC[1] = 0x08;

			// PD
			FieldPD = new Byte[3];
			FieldPD[0] = 0x05;
			FieldPD[1] = 0x00;
			FieldPD[2] = 0x3c;

			Init(localindex, genindex, userindex, nameindex, publicnumber, typenumber, ref contactnumber, ringtoneindex, pictureindex);
		}

		private ExecuteContactInfo(ContactInfo ci):base(ci) {}

		#region IMessage Membres

		/// <summary>
		/// Clone l'objet,
		/// le nouvel objet retourné est équivalent à this.
		/// </summary>
		/// <returns>Retourne un IMessage.</returns>
		[DispId(60)]
		public new IMessage Clone()
		{
			return new ExecuteContactInfo(this.LocalIndex, this.GenIndex, this.UserIndex, this.NameIndex, this.PublicNumber, this.TypeNumber, this.ContactNumber, this.RingtoneIndex, this.PictureIndex);
		}

		/// <summary>
		/// Retourne une description de l'objet.
		/// </summary>
		/// <returns>Retourne une string.</returns>
		[DispId(61)]
		public new string ToString()
		{
			return "ExecuteContactInfo";
		}
		#endregion
	}
}
