/*
 * Models three families of request and response messages: a font character bitmap, a default date
 * format and a date, each carried as a byte payload in FieldINFO. Each family has a base class
 * whose FieldINFO setter decodes the payload into properties that only code in the same assembly
 * can change. Ask, Response and Execute subclasses fill FieldFT, FieldFC and FieldPD with fixed
 * values in their constructors. The Response and Execute subclasses add Init methods that encode
 * typed values into FieldINFO. Every Clone copies FieldPD and FieldINFO into a fresh instance, so
 * the setter re-derives the properties, and multi-byte numbers are written and read high byte
 * first.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Base for font character messages, whose payload starts with a five-byte header: code in two
	/// bytes, then dimension, width and height.
	/// </summary>
	[Guid("09C14706-A6C8-4348-BC8E-B5D6CC22FB6E")]
	public class FontChar : Message, IMessage, IParse
	{
		/// <summary>
		/// Constructors that take a ushort cast it to this short, so codes above 0x7FFF appear
		/// negative here while their two bytes stay the same; for example, 0xFFFD is held as -3.
		/// </summary>
		private short unicodeCodification;

		private byte fontDimension;

		private byte widthPixel;

		private byte heightPixel;

		/// <summary>
		/// Filled only by Init or by the subclass FieldINFO setters; this base class never sets it.
		/// </summary>
		private byte[] bitmapArray;

		[DispId(40)]
		public virtual short UnicodeCodification
		{
			get
			{
				return this.unicodeCodification;
			}
			internal set
			{
				this.unicodeCodification = value;
			}
		}

		[DispId(41)]
		public virtual byte FontDimension
		{
			get
			{
				return this.fontDimension;
			}
			internal set
			{
				this.fontDimension = value;
			}
		}

		[DispId(42)]
		public virtual byte WidthPixel
		{
			get
			{
				return this.widthPixel;
			}
			internal set
			{
				this.widthPixel = value;
			}
		}

		[DispId(43)]
		public virtual byte HeightPixel
		{
			get
			{
				return this.heightPixel;
			}
			internal set
			{
				this.heightPixel = value;
			}
		}

		[DispId(44)]
		public virtual byte[] BitmapArray
		{
			get
			{
				return this.bitmapArray;
			}
			internal set
			{
				this.bitmapArray = value;
			}
		}

		[DispId(45)]
		public override byte[] FieldINFO
		{
			get
			{
				return base.FieldINFO;
			}
			set
			{
				base.FieldINFO = value;
				// Payloads shorter than five bytes are stored but leave every property at its
				// previous value. BitConverter reads in host order, so on a little-endian host,
				// putting INFO[0] at index 1 makes it the high byte; for example, INFO[0]=0x00 and
				// INFO[1]=0x41 give 65.
				if (value != null && value.Length >= 5)
				{
					byte[] array = new byte[2];
					array[1] = FieldINFO[0];
					array[0] = FieldINFO[1];
					UnicodeCodification = BitConverter.ToInt16(array, 0);
					FontDimension = FieldINFO[2];
					WidthPixel = FieldINFO[3];
					HeightPixel = FieldINFO[4];
				}
			}
		}

		[DispId(46)]
		public override string ToString()
		{
			return "FontChar";
		}

		/// <summary>
		/// Deep-copies FieldPD and FieldINFO into a new FontChar, and assigning the copied payload
		/// through the setter re-derives the header properties. FieldFT and FieldFC are not copied
		/// here, and a null array stays null in the copy.
		/// </summary>
		[DispId(47)]
		public override IMessage Clone()
		{
			FontChar obj = new FontChar();
			byte[] array = null;
			if (FieldPD != null)
			{
				array = new byte[FieldPD.Length];
				for (int i = 0; i < FieldPD.Length; i++)
				{
					array[i] = FieldPD[i];
				}
			}
			obj.FieldPD = array;
			byte[] array2 = null;
			if (FieldINFO != null)
			{
				array2 = new byte[FieldINFO.Length];
				for (int i = 0; i < FieldINFO.Length; i++)
				{
					array2[i] = FieldINFO[i];
				}
			}
			obj.FieldINFO = array2;
			return obj;
		}
	}

	/// <summary>
	/// Request variant; it never assigns FieldINFO, so its properties keep their defaults until a
	/// payload is set.
	/// </summary>
	[Guid("EDAD41DE-9EEC-49e4-AFC7-02BBE0179210")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class AskFontChar : FontChar, IMessage, IParse
	{
		public AskFontChar()
		{
			// FieldFC 105 is shared by all three font character classes; only FieldFT tells them
			// apart (126 here, 127 for the response, 125 for execute).
			FieldFT = 126;
			byte[] array = new byte[1];
			array[0] = 105;
			FieldFC = array;
			byte[] array2 = new byte[1];
			array2[0] = 0;
			FieldPD = array2;
		}

		[DispId(50)]
		public override string ToString()
		{
			return "AskFontChar";
		}

		[DispId(51)]
		public override IMessage Clone()
		{
			// Starting from the AskFontChar constructor gives the copy the same FieldFT and
			// FieldFC as the original without copying them.
			AskFontChar obj = new AskFontChar();
			byte[] array = null;
			if (FieldPD != null)
			{
				array = new byte[FieldPD.Length];
				for (int i = 0; i < FieldPD.Length; i++)
				{
					array[i] = FieldPD[i];
				}
			}
			obj.FieldPD = array;
			byte[] array2 = null;
			if (FieldINFO != null)
			{
				array2 = new byte[FieldINFO.Length];
				for (int i = 0; i < FieldINFO.Length; i++)
				{
					array2[i] = FieldINFO[i];
				}
			}
			obj.FieldINFO = array2;
			return obj;
		}
	}

	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("A5D9B57D-819F-4c36-B666-792D9D9AF053")]
	public class ResponseFontChar : FontChar, IMessage, IParse
	{
		public ResponseFontChar()
		{
			FieldFT = 127;
			byte[] array = new byte[1];
			array[0] = 105;
			FieldFC = array;
			// Until Init runs, FieldPD is {5, 0, 0} and FieldINFO is not set.
			byte[] array2 = new byte[3];
			array2[0] = 5;
			FieldPD = array2;
		}

		/// <summary>
		/// The ushort code is reinterpreted as short with its bits unchanged; the bitmap goes to
		/// Init by reference but is not reassigned there.
		/// </summary>
		public ResponseFontChar(ushort unicodeCodification, byte fontDimension, byte widthPixel, byte heightPixel, byte[] bitmapArray)
			: this()
		{
			Init((short)unicodeCodification, fontDimension, widthPixel, heightPixel, ref bitmapArray);
		}

		/// <summary>
		/// Builds FieldPD and the payload from the arguments. The expected length is five header
		/// bytes plus one bit per pixel, rounded up to whole bytes. For width 5 and height 7, 35
		/// bits leave remainder 3, so 35/8 = 4, plus 1, plus 5 gives 10, and FieldPD becomes {5, 0,
		/// 10}. The largest case, 255 by 255, gives 8134, so two bytes always hold it.
		/// </summary>
		[DispId(50)]
		public virtual void Init(short unicodeCodification, byte fontDimension, byte widthPixel, byte heightPixel, ref byte[] bitmapArray)
		{
			long num = 0L;
			long num2 = 0L;
			if (widthPixel * heightPixel % 8 == 0)
			{
				num2 = widthPixel * heightPixel / 8 + 5;
			}
			else
			{
				num2 = widthPixel * heightPixel / 8 + 1 + 5;
			}
			if (bitmapArray != null)
			{
				num = bitmapArray.Length;
			}
			// This length comes from the dimensions, not from bitmapArray, so a bitmap of another
			// size still yields the computed value while FieldINFO holds the actual bytes.
			FieldPD = new byte[3]
			{
				5,
				(byte)(num2 >> 8),
				(byte)num2
			};
			// A null bitmap leaves num at 0, producing a header-only payload of five bytes.
			byte[] array = new byte[5 + num];
			// Written high byte first, the inverse of the setter's decoding; for example, 0x00E9
			// becomes {0x00, 0xE9}.
			array[0] = (byte)((ushort)unicodeCodification >> 8);
			array[1] = (byte)unicodeCodification;
			array[2] = fontDimension;
			array[3] = widthPixel;
			array[4] = heightPixel;
			for (int i = 0; i < num; i++)
			{
				array[5 + i] = bitmapArray[i];
			}
			// base.FieldINFO reaches the FontChar setter, which decodes the header. It skips this
			// class's override, so the bitmap is not copied out of the payload here.
			base.FieldINFO = array;
			UnicodeCodification = unicodeCodification;
			FontDimension = fontDimension;
			WidthPixel = widthPixel;
			HeightPixel = heightPixel;
			// BitmapArray keeps the caller's array reference, while FieldINFO holds its own copy
			// of the bytes. Later edits to the caller's array therefore show up in BitmapArray but
			// not in the payload.
			BitmapArray = bitmapArray;
		}

		[DispId(51)]
		public override byte[] FieldINFO
		{
			get
			{
				return base.FieldINFO;
			}
			set
			{
				base.FieldINFO = value;
				// base.FieldINFO first runs the FontChar setter, which decodes the header for
				// payloads of five bytes or more. This override needs at least six bytes to
				// extract the bitmap, so a five-byte payload leaves BitmapArray at its previous
				// value.
				if (value != null && value.Length >= 6)
				{
					byte[] array = new byte[2];
					array[1] = FieldINFO[0];
					array[0] = FieldINFO[1];
					UnicodeCodification = BitConverter.ToInt16(array, 0);
					FontDimension = FieldINFO[2];
					WidthPixel = FieldINFO[3];
					HeightPixel = FieldINFO[4];
					// Everything after the five-byte header goes into a fresh array, so
					// BitmapArray shares no storage with FieldINFO.
					BitmapArray = new byte[FieldINFO.Length - 5];
					for (int i = 5; i < FieldINFO.Length; i++)
					{
						BitmapArray[i - 5] = FieldINFO[i];
					}
				}
			}
		}

		[DispId(52)]
		public override string ToString()
		{
			return "ResponseFontChar";
		}

		[DispId(53)]
		public override IMessage Clone()
		{
			// The default constructor's FieldPD is replaced by the copy, and assigning the copied
			// payload last re-decodes both header and bitmap.
			ResponseFontChar obj = new ResponseFontChar();
			byte[] array = null;
			if (FieldPD != null)
			{
				array = new byte[FieldPD.Length];
				for (int i = 0; i < FieldPD.Length; i++)
				{
					array[i] = FieldPD[i];
				}
			}
			obj.FieldPD = array;
			byte[] array2 = null;
			if (FieldINFO != null)
			{
				array2 = new byte[FieldINFO.Length];
				for (int i = 0; i < FieldINFO.Length; i++)
				{
					array2[i] = FieldINFO[i];
				}
			}
			obj.FieldINFO = array2;
			return obj;
		}
	}

	/// <summary>
	/// Same layout, encoding and Init arithmetic as ResponseFontChar; only FieldFT and the ToString
	/// name differ.
	/// </summary>
	[Guid("8FB9F44A-BDC8-4d71-A5BB-D8EBCD716257")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ExecuteFontChar : FontChar, IMessage, IParse
	{
		public ExecuteFontChar()
		{
			FieldFT = 125;
			byte[] array = new byte[1];
			array[0] = 105;
			FieldFC = array;
			byte[] array2 = new byte[3];
			array2[0] = 5;
			FieldPD = array2;
		}

		public ExecuteFontChar(ushort unicodeCodification, byte fontDimension, byte widthPixel, byte heightPixel, byte[] bitmapArray)
			: this()
		{
			Init((short)unicodeCodification, fontDimension, widthPixel, heightPixel, ref bitmapArray);
		}

		[DispId(50)]
		public virtual void Init(short unicodeCodification, byte fontDimension, byte widthPixel, byte heightPixel, ref byte[] bitmapArray)
		{
			long num = 0L;
			long num2 = 0L;
			if (widthPixel * heightPixel % 8 == 0)
			{
				num2 = widthPixel * heightPixel / 8 + 5;
			}
			else
			{
				num2 = widthPixel * heightPixel / 8 + 1 + 5;
			}
			if (bitmapArray != null)
			{
				num = bitmapArray.Length;
			}
			FieldPD = new byte[3]
			{
				5,
				(byte)(num2 >> 8),
				(byte)num2
			};
			byte[] array = new byte[5 + num];
			array[0] = (byte)((ushort)unicodeCodification >> 8);
			array[1] = (byte)unicodeCodification;
			array[2] = fontDimension;
			array[3] = widthPixel;
			array[4] = heightPixel;
			for (int i = 0; i < num; i++)
			{
				array[5 + i] = bitmapArray[i];
			}
			base.FieldINFO = array;
			UnicodeCodification = unicodeCodification;
			FontDimension = fontDimension;
			WidthPixel = widthPixel;
			HeightPixel = heightPixel;
			BitmapArray = bitmapArray;
		}

		[DispId(51)]
		public override byte[] FieldINFO
		{
			get
			{
				return base.FieldINFO;
			}
			set
			{
				base.FieldINFO = value;
				// The two bytes are assigned in the opposite statement order to ResponseFontChar
				// but land at the same indexes, so the decoded code is identical.
				if (value != null && value.Length >= 6)
				{
					byte[] array = new byte[2];
					array[0] = FieldINFO[1];
					array[1] = FieldINFO[0];
					UnicodeCodification = BitConverter.ToInt16(array, 0);
					FontDimension = FieldINFO[2];
					WidthPixel = FieldINFO[3];
					HeightPixel = FieldINFO[4];
					BitmapArray = new byte[FieldINFO.Length - 5];
					for (int i = 5; i < FieldINFO.Length; i++)
					{
						BitmapArray[i - 5] = FieldINFO[i];
					}
				}
			}
		}

		[DispId(52)]
		public override string ToString()
		{
			return "ExecuteFontChar";
		}

		[DispId(53)]
		public override IMessage Clone()
		{
			ExecuteFontChar obj = new ExecuteFontChar();
			byte[] array = null;
			if (FieldPD != null)
			{
				array = new byte[FieldPD.Length];
				for (int i = 0; i < FieldPD.Length; i++)
				{
					array[i] = FieldPD[i];
				}
			}
			obj.FieldPD = array;
			byte[] array2 = null;
			if (FieldINFO != null)
			{
				array2 = new byte[FieldINFO.Length];
				for (int i = 0; i < FieldINFO.Length; i++)
				{
					array2[i] = FieldINFO[i];
				}
			}
			obj.FieldINFO = array2;
			return obj;
		}
	}

	/// <summary>
	/// Base for default date format messages, whose payload is a single byte.
	/// </summary>
	[Guid("F2C7AFE4-EACF-437a-9A0D-F636CE798F27")]
	public class DateFormat : Message, IMessage, IParse
	{
		private byte defaultDateFormat;

		[DispId(40)]
		public virtual byte DefaultDateFormat
		{
			get
			{
				return this.defaultDateFormat;
			}
			internal set
			{
				this.defaultDateFormat = value;
			}
		}

		[DispId(41)]
		public override byte[] FieldINFO
		{
			get
			{
				return base.FieldINFO;
			}
			set
			{
				base.FieldINFO = value;
				// Only the first byte is read and extra bytes are ignored; an empty or null
				// payload leaves DefaultDateFormat unchanged.
				if (value != null && value.Length > 0)
				{
					DefaultDateFormat = FieldINFO[0];
				}
			}
		}

		[DispId(42)]
		public override string ToString()
		{
			return "DateFormat";
		}

		[DispId(43)]
		public override IMessage Clone()
		{
			DateFormat obj = new DateFormat();
			byte[] array = null;
			if (FieldPD != null)
			{
				array = new byte[FieldPD.Length];
				for (int i = 0; i < FieldPD.Length; i++)
				{
					array[i] = FieldPD[i];
				}
			}
			obj.FieldPD = array;
			byte[] array2 = null;
			if (FieldINFO != null)
			{
				array2 = new byte[FieldINFO.Length];
				for (int i = 0; i < FieldINFO.Length; i++)
				{
					array2[i] = FieldINFO[i];
				}
			}
			obj.FieldINFO = array2;
			return obj;
		}
	}

	[Guid("F1986102-0048-426d-939A-FCA70798F0F9")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class AskDateFormat : DateFormat, IMessage, IParse
	{
		public AskDateFormat()
		{
			// FieldFC 103 marks all date format classes; this request carries a single zero in
			// FieldPD and no payload.
			FieldFT = 126;
			byte[] array = new byte[1];
			array[0] = 103;
			FieldFC = array;
			byte[] array2 = new byte[1];
			array2[0] = 0;
			FieldPD = array2;
		}

		[DispId(50)]
		public override string ToString()
		{
			return "AskDateFormat";
		}

		[DispId(51)]
		public override IMessage Clone()
		{
			AskDateFormat obj = new AskDateFormat();
			byte[] array = null;
			if (FieldPD != null)
			{
				array = new byte[FieldPD.Length];
				for (int i = 0; i < FieldPD.Length; i++)
				{
					array[i] = FieldPD[i];
				}
			}
			obj.FieldPD = array;
			byte[] array2 = null;
			if (FieldINFO != null)
			{
				array2 = new byte[FieldINFO.Length];
				for (int i = 0; i < FieldINFO.Length; i++)
				{
					array2[i] = FieldINFO[i];
				}
			}
			obj.FieldINFO = array2;
			return obj;
		}
	}

	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("D6C28623-4FAD-4900-B217-280BD980BEDA")]
	public class ResponseDateFormat : DateFormat, IMessage, IParse
	{
		public ResponseDateFormat()
		{
			FieldFT = 127;
			byte[] array = new byte[1];
			array[0] = 103;
			FieldFC = array;
			// FieldPD holds 1, which matches the length of the one-byte payload assigned next.
			byte[] array2 = new byte[1];
			array2[0] = 1;
			FieldPD = array2;
			// Assigning a zeroed one-byte payload through the setter makes DefaultDateFormat start
			// at 0 and leaves FieldINFO non-null before any Init.
			byte[] fieldINFO = new byte[1];
			FieldINFO = fieldINFO;
		}

		public ResponseDateFormat(byte defaultDateFormat)
			: this()
		{
			Init(defaultDateFormat);
		}

		/// <summary>
		/// Wraps the byte in a new payload; the setter already derives DefaultDateFormat from it,
		/// so the assignment that follows writes the same value.
		/// </summary>
		[DispId(50)]
		public virtual void Init(byte defaultDateFormat)
		{
			byte[] fieldINFO = new byte[1]
			{
				defaultDateFormat
			};
			FieldINFO = fieldINFO;
			DefaultDateFormat = defaultDateFormat;
		}

		[DispId(51)]
		public override string ToString()
		{
			return "ResponseDateFormat";
		}

		[DispId(52)]
		public override IMessage Clone()
		{
			ResponseDateFormat obj = new ResponseDateFormat();
			byte[] array = null;
			if (FieldPD != null)
			{
				array = new byte[FieldPD.Length];
				for (int i = 0; i < FieldPD.Length; i++)
				{
					array[i] = FieldPD[i];
				}
			}
			obj.FieldPD = array;
			byte[] array2 = null;
			if (FieldINFO != null)
			{
				array2 = new byte[FieldINFO.Length];
				for (int i = 0; i < FieldINFO.Length; i++)
				{
					array2[i] = FieldINFO[i];
				}
			}
			obj.FieldINFO = array2;
			return obj;
		}
	}

	/// <summary>
	/// Mirrors ResponseDateFormat, including the one-byte payload set in its constructor; only
	/// FieldFT and the ToString name differ.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("51075ECF-8017-4f31-97CD-69567A6ABA17")]
	public class ExecuteDateFormat : DateFormat, IMessage, IParse
	{
		public ExecuteDateFormat()
		{
			FieldFT = 125;
			byte[] array = new byte[1];
			array[0] = 103;
			FieldFC = array;
			byte[] array2 = new byte[1];
			array2[0] = 1;
			FieldPD = array2;
			byte[] fieldINFO = new byte[1];
			FieldINFO = fieldINFO;
		}

		public ExecuteDateFormat(byte defaultDateFormat)
			: this()
		{
			Init(defaultDateFormat);
		}

		[DispId(50)]
		public virtual void Init(byte defaultDateFormat)
		{
			byte[] fieldINFO = new byte[1]
			{
				defaultDateFormat
			};
			FieldINFO = fieldINFO;
			DefaultDateFormat = defaultDateFormat;
		}

		[DispId(51)]
		public override string ToString()
		{
			return "ExecuteDateFormat";
		}

		[DispId(52)]
		public override IMessage Clone()
		{
			ExecuteDateFormat obj = new ExecuteDateFormat();
			byte[] array = null;
			if (FieldPD != null)
			{
				array = new byte[FieldPD.Length];
				for (int i = 0; i < FieldPD.Length; i++)
				{
					array[i] = FieldPD[i];
				}
			}
			obj.FieldPD = array;
			byte[] array2 = null;
			if (FieldINFO != null)
			{
				array2 = new byte[FieldINFO.Length];
				for (int i = 0; i < FieldINFO.Length; i++)
				{
					array2[i] = FieldINFO[i];
				}
			}
			obj.FieldINFO = array2;
			return obj;
		}
	}

	/// <summary>
	/// Base for date messages, whose four-byte payload is day, month, then the year high byte
	/// first.
	/// </summary>
	[Guid("7DD5A66C-06A1-49db-8384-38430B4233AD")]
	public class Date : Message, IMessage, IParse
	{
		private byte day;

		private byte month;

		private short year;

		[DispId(40)]
		public virtual byte Day
		{
			get
			{
				return this.day;
			}
			internal set
			{
				this.day = value;
			}
		}

		[DispId(41)]
		public virtual byte Month
		{
			get
			{
				return this.month;
			}
			internal set
			{
				this.month = value;
			}
		}

		[DispId(42)]
		public virtual short Year
		{
			get
			{
				return this.year;
			}
			internal set
			{
				this.year = value;
			}
		}

		[DispId(43)]
		public override byte[] FieldINFO
		{
			get
			{
				return base.FieldINFO;
			}
			set
			{
				base.FieldINFO = value;
				// Payloads under four bytes leave Day, Month and Year unchanged. The year is
				// rebuilt the same way as the font code, so bytes 0x01 and 0x2C at positions 2 and
				// 3 give 300.
				if (value != null && value.Length >= 4)
				{
					Day = FieldINFO[0];
					Month = FieldINFO[1];
					byte[] array = new byte[2];
					array[1] = FieldINFO[2];
					array[0] = FieldINFO[3];
					Year = BitConverter.ToInt16(array, 0);
				}
			}
		}

		[DispId(44)]
		public override string ToString()
		{
			return "Date";
		}

		[DispId(45)]
		public override IMessage Clone()
		{
			Date obj = new Date();
			byte[] array = null;
			if (FieldPD != null)
			{
				array = new byte[FieldPD.Length];
				for (int i = 0; i < FieldPD.Length; i++)
				{
					array[i] = FieldPD[i];
				}
			}
			obj.FieldPD = array;
			byte[] array2 = null;
			if (FieldINFO != null)
			{
				array2 = new byte[FieldINFO.Length];
				for (int i = 0; i < FieldINFO.Length; i++)
				{
					array2[i] = FieldINFO[i];
				}
			}
			obj.FieldINFO = array2;
			return obj;
		}
	}

	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("E1478D76-B331-4592-8800-771B0841AF3E")]
	public class AskDate : Date, IMessage, IParse
	{
		public AskDate()
		{
			// FieldFC 101 identifies the date classes; this request sends one zero in FieldPD and
			// no payload.
			FieldFT = 126;
			byte[] array = new byte[1];
			array[0] = 101;
			FieldFC = array;
			byte[] array2 = new byte[1];
			array2[0] = 0;
			FieldPD = array2;
		}

		[DispId(50)]
		public override string ToString()
		{
			return "AskDate";
		}

		[DispId(51)]
		public override IMessage Clone()
		{
			AskDate obj = new AskDate();
			byte[] array = null;
			if (FieldPD != null)
			{
				array = new byte[FieldPD.Length];
				for (int i = 0; i < FieldPD.Length; i++)
				{
					array[i] = FieldPD[i];
				}
			}
			obj.FieldPD = array;
			byte[] array2 = null;
			if (FieldINFO != null)
			{
				array2 = new byte[FieldINFO.Length];
				for (int i = 0; i < FieldINFO.Length; i++)
				{
					array2[i] = FieldINFO[i];
				}
			}
			obj.FieldINFO = array2;
			return obj;
		}
	}

	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("A0186DEB-03D5-43a3-B667-A5A2BB9203C2")]
	public class ResponseDate : Date, IMessage, IParse
	{
		public ResponseDate()
		{
			FieldFT = 127;
			byte[] array = new byte[1];
			array[0] = 101;
			FieldFC = array;
			byte[] array2 = new byte[1];
			// FieldPD holds 4, the payload length. The zeroed four-byte payload assigned next
			// makes Day, Month and Year start at 0.
			array2[0] = 4;
			FieldPD = array2;
			byte[] fieldINFO = new byte[4];
			FieldINFO = fieldINFO;
		}

		/// <summary>
		/// A ushort year above 32767 becomes a negative short, but Init writes the same two bytes,
		/// so the payload round-trips.
		/// </summary>
		public ResponseDate(byte day, byte month, ushort year)
			: this()
		{
			Init(day, month, (short)year);
		}

		[DispId(50)]
		public virtual void Init(byte day, byte month, short year)
		{
			// The year is split high byte first, the inverse of the setter, so decoding this array
			// gives back the same Day, Month and Year.
			byte[] fieldINFO = new byte[4]
			{
				day,
				month,
				(byte)((ushort)year >> 8),
				(byte)year
			};
			FieldINFO = fieldINFO;
			Day = day;
			Month = month;
			Year = year;
		}

		[DispId(51)]
		public override string ToString()
		{
			return "ResponseDate";
		}

		[DispId(52)]
		public override IMessage Clone()
		{
			ResponseDate obj = new ResponseDate();
			byte[] array = null;
			if (FieldPD != null)
			{
				array = new byte[FieldPD.Length];
				for (int i = 0; i < FieldPD.Length; i++)
				{
					array[i] = FieldPD[i];
				}
			}
			obj.FieldPD = array;
			byte[] array2 = null;
			if (FieldINFO != null)
			{
				array2 = new byte[FieldINFO.Length];
				for (int i = 0; i < FieldINFO.Length; i++)
				{
					array2[i] = FieldINFO[i];
				}
			}
			obj.FieldINFO = array2;
			return obj;
		}
	}

	/// <summary>
	/// Same as ResponseDate apart from FieldFT and the ToString name.
	/// </summary>
	[Guid("1C04ACDA-68DC-443b-95AC-3AB707E72AA4")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ExecuteDate : Date, IMessage, IParse
	{
		public ExecuteDate()
		{
			FieldFT = 125;
			byte[] array = new byte[1];
			array[0] = 101;
			FieldFC = array;
			byte[] array2 = new byte[1];
			array2[0] = 4;
			FieldPD = array2;
			byte[] fieldINFO = new byte[4];
			FieldINFO = fieldINFO;
		}

		public ExecuteDate(byte day, byte month, ushort year)
			: this()
		{
			Init(day, month, (short)year);
		}

		[DispId(50)]
		public virtual void Init(byte day, byte month, short year)
		{
			byte[] fieldINFO = new byte[4]
			{
				day,
				month,
				(byte)((ushort)year >> 8),
				(byte)year
			};
			FieldINFO = fieldINFO;
			Day = day;
			Month = month;
			Year = year;
		}

		[DispId(51)]
		public override string ToString()
		{
			return "ExecuteDate";
		}

		[DispId(52)]
		public override IMessage Clone()
		{
			ExecuteDate obj = new ExecuteDate();
			byte[] array = null;
			if (FieldPD != null)
			{
				array = new byte[FieldPD.Length];
				for (int i = 0; i < FieldPD.Length; i++)
				{
					array[i] = FieldPD[i];
				}
			}
			obj.FieldPD = array;
			byte[] array2 = null;
			if (FieldINFO != null)
			{
				array2 = new byte[FieldINFO.Length];
				for (int i = 0; i < FieldINFO.Length; i++)
				{
					array2[i] = FieldINFO[i];
				}
			}
			obj.FieldINFO = array2;
			return obj;
		}
	}
}
