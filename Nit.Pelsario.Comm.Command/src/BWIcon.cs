/*
 * Models an icon message whose INFO field packs a two-byte progressive index, a width byte, a
 * height byte and the bitmap bytes. Assigning INFO through a BWIcon-typed reference unpacks these
 * into properties that only this assembly can set. AskBWIcon presets the ask frame's FT, FC and
 * PD. Both Clone methods copy PD and INFO into a new instance through that same setter, so the
 * clone's derived properties are parsed again.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("2FB61F58-9655-4326-A45F-49CF0AD27938")]
	public class BWIcon : Message, IMessage, IParse
    {
		private short _iPI;
		private byte _widthPixel;
		private byte _heightPixel;
		private byte[] _bitmapArray;
		
		[DispId(40)]
		public short IconProgressiveIndex
		{
			get
			{
				return this._iPI;
			}
			internal set
			{
				this._iPI = value;
			}
		}

		[DispId(41)]
		public byte WidthPixel
		{
			get
			{
				return this._widthPixel;
			}
			internal set
			{
				this._widthPixel = value;
			}
		}

		[DispId(42)]
		public byte HeightPixel
		{
			get
			{
				return this._heightPixel;
			}
			internal set
			{
				this._heightPixel = value;
			}
		}

		[DispId(43)]
		public byte[] BitmapArray
		{
			get
			{
				return this._bitmapArray;
			}
			internal set
			{
				this._bitmapArray = value;
			}
		}

		/// <summary>
		/// Declared with new rather than override, so the unpacking runs only when the property is
		/// set through a BWIcon or AskBWIcon reference. Setting it through a Message reference
		/// stores the bytes without parsing them.
		/// </summary>
		[DispId(44)]
		new public byte[] FieldINFO
		{
			get
			{
				return base.FieldINFO;
			}
			set
			{
				base.FieldINFO = value;
				// Null or fewer than four bytes leaves the index, width, height and bitmap at
				// their previous values. The base setter above has already stored the array and
				// recomputed the FCS.
				if (value != null && value.Length >= 4)
				{
					// The bytes are swapped before BitConverter, so on a little-endian machine
					// byte 0 is the high byte. For example, 0x01 0x02 gives 0x0102, which is 258.
					byte[] swappedArray = new byte[2];
					swappedArray[1] = this.FieldINFO[0];
					swappedArray[0] = this.FieldINFO[1];
					this.IconProgressiveIndex = (short)BitConverter.ToUInt16(swappedArray, 0);
					this.WidthPixel = this.FieldINFO[2];
					this.HeightPixel = this.FieldINFO[3];
					// Everything after the four header bytes is the bitmap, so an INFO of exactly
					// four bytes yields an empty bitmap.
					byte[] bitmap = new byte[this.FieldINFO.Length - 4];
					Array.Copy(this.FieldINFO, 4, bitmap, 0, bitmap.Length);
					this.BitmapArray = bitmap;
				}
			}
		}

		[DispId(45)]
		new public string ToString()
		{
			return "BWIcon";
		}

		[DispId(46)]
		public override IMessage Clone()
		{
			BWIcon p = new BWIcon();
			byte[] pdval = null;
			int index;
			if (this.FieldPD != null)
			{
				pdval = new byte[this.FieldPD.Length];
				for (index = 0; index < this.FieldPD.Length; index++)
					pdval[index] = this.FieldPD[index];
			}
			p.FieldPD = pdval;
			byte[] infoval = null;
			if (this.FieldINFO != null)
			{
				infoval = new byte[this.FieldINFO.Length];
				for (index = 0; index < this.FieldINFO.Length; index++)
					infoval[index] = this.FieldINFO[index];
			}
			// p is BWIcon-typed, so this assignment reparses INFO on the clone. FT and FC are not
			// copied.
			p.FieldINFO = infoval;
			return p;
		}
	}

	[Guid("5B890CC5-D0DB-4baa-B4A7-3A0B73EDAD07")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class AskBWIcon : BWIcon, IMessage, IParse
    {
		/// <summary>
		/// With FT 126, FC 106 and PD 0, the FCS works out to 107 and 214.
		/// </summary>
		public AskBWIcon()
		{
			this.FieldFT = Message.ASK;
			byte[] fc = { 106 };
			this.FieldFC = fc;
			byte[] pd = { 0x00 };
			this.FieldPD = pd;
		}

		[DispId(50)]
		new public string ToString()
		{
			return "AskBWIcon";
		}

		[DispId(51)]
		public override IMessage Clone()
		{
			AskBWIcon p = new AskBWIcon();
			byte[] pdval = null;
			int index;
			if (this.FieldPD != null)
			{
				pdval = new byte[this.FieldPD.Length];
				for (index = 0; index < this.FieldPD.Length; index++)
					pdval[index] = this.FieldPD[index];
			}
			p.FieldPD = pdval;
			byte[] infoval = null;
			if (this.FieldINFO != null)
			{
				infoval = new byte[this.FieldINFO.Length];
				for (index = 0; index < this.FieldINFO.Length; index++)
					infoval[index] = this.FieldINFO[index];
			}
			p.FieldINFO = infoval;
			return p;
		}
    }
}
