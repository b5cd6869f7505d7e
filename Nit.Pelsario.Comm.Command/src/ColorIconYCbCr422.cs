/*
 * Decodes color icon messages: ColorIconYCbCr422 splits a FieldINFO payload into a signed index, a
 * width, a height and the remaining bitmap bytes. Its two subclasses preset FieldFT 0x7E and
 * FieldFC 0x6D and differ in FieldPD: 0x00 with no payload, 0x01, or 0x02 with a two-byte index
 * sent high byte first. Decoding happens inside the hiding FieldINFO setter, so the properties
 * refresh whenever FieldINFO is assigned through a reference typed as this class or a subclass,
 * including inside Clone. Clone builds a default instance of the same class and copies FieldPD and
 * FieldINFO into new arrays, leaving FieldFT and FieldFC to that instance's constructor.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[GuidAttribute("8076319E-50E8-45bf-BE2C-651BB9E48D38")]
	public class ColorIconYCbCr422 : Nit.Pelsario.Comm.Command.Message, IMessage, IParse
	{
		private Int16 x_shIconProgressiveIndex;
		private byte x_bWidthPixel;
		private byte x_bHeightPixel;
		/// <summary>
		/// Bytes of FieldINFO after the four-byte header, held in a separate array, so later
		/// changes to FieldINFO do not reach it.
		/// </summary>
		private byte[] bArrBitmapArray;


		public ColorIconYCbCr422()
		{
		}

		[DispId(40)]
		public Int16 IconProgressiveIndex
		{
			get { return x_shIconProgressiveIndex; }
			internal set { x_shIconProgressiveIndex = value; }
		}

		[DispId(41)]
		public byte WidthPixel
		{
			get { return x_bWidthPixel; }
			internal set { x_bWidthPixel = value; }
		}

		[DispId(42)]
		public byte HeightPixel
		{
			get { return x_bHeightPixel; }
			internal set { x_bHeightPixel = value; }
		}

		[DispId(43)]
		public byte[] BitmapArray
		{
			get { return bArrBitmapArray; }
			internal set { bArrBitmapArray = value; }
		}

		/// <summary>
		/// Stores the bytes in the base first, then decodes them when at least 4 are given. Shorter
		/// or null input leaves the decoded properties at their old values. Because this hides the
		/// base property rather than overriding it, an assignment through a Message-typed reference
		/// skips the decoding.
		/// </summary>
		[DispId(44)]
		public new byte[] FieldINFO
		{
			get
			{
				return base.FieldINFO;
			}
			set
			{
				base.FieldINFO = value;
				if ( value != null && value.Length >= 4 )
				{
					// BitConverter reads in host order, so the pair is reversed; on a
					// little-endian host byte 0 becomes the high byte, e.g. {0x01, 0x2C} gives
					// 300.
					byte[] b = {FieldINFO[1], FieldINFO[0]};
					IconProgressiveIndex = BitConverter.ToInt16(b, 0);
					WidthPixel = FieldINFO[2];
					HeightPixel = FieldINFO[3];
					// A payload of exactly 4 bytes yields an empty bitmap array, not null.
					byte[] bmp = new byte[FieldINFO.Length - 4];
					Array.Copy(FieldINFO, 4, bmp, 0, bmp.Length);
					BitmapArray = bmp;
				}
			}
		}

		[DispId(45)]
		public new string ToString()
		{
			return "ColorIconYCbCr422";
		}

		[DispId(46)]
		public new Nit.Pelsario.Comm.Command.IMessage Clone()
		{
			Nit.Pelsario.Comm.Command.ColorIconYCbCr422 message = new Nit.Pelsario.Comm.Command.ColorIconYCbCr422();

			// Copied into a new array so the clone shares no buffer with this instance; null stays
			// null.
			byte[] btPD1 = null;
			if ( FieldPD != null )
			{
				btPD1 = new byte[FieldPD.Length];
				for ( int i=0; i < FieldPD.Length; i++ )
					btPD1[i] = FieldPD[i];
			}
			message.FieldPD = btPD1;

			byte[] btPI1 = null;
			if ( FieldINFO != null )
			{
				btPI1 = new byte[FieldINFO.Length];
				for ( int i=0; i < FieldINFO.Length; i++ )
					btPI1[i] = FieldINFO[i];
			}
			// Goes through the decoding setter, so the clone's index, size and bitmap are refilled
			// from the copied bytes.
			message.FieldINFO = btPI1;

			return message;
		}
    }

	[ClassInterface( ClassInterfaceType.AutoDual )]
	[GuidAttribute("951212A5-564D-446d-B04F-748D1D50F4C1")]
	public class AskColorIconYCbCr422 : ColorIconYCbCr422, IMessage, IParse
	{
		public AskColorIconYCbCr422()
		{
			FieldFT = (byte)0x7E;

			byte[] btFC1 = {(byte)0x6D}; // 0x6D
			FieldFC = btFC1;

			byte[] btPD1 = {0x00}; // 0x00
			FieldPD = btPD1;
		}

		[DispId(50)]
		public new string ToString()
		{
			return "AskColorIconYCbCr422";
		}

		[DispId(51)]
		public new Nit.Pelsario.Comm.Command.IMessage Clone()
		{
			Nit.Pelsario.Comm.Command.AskColorIconYCbCr422 message = new Nit.Pelsario.Comm.Command.AskColorIconYCbCr422();

			byte[] btPD1 = null;
			if ( FieldPD != null )
			{
				btPD1 = new byte[FieldPD.Length];
				for ( int i=0; i < FieldPD.Length; i++ )
					btPD1[i] = FieldPD[i];
			}
			message.FieldPD = btPD1;

			byte[] btPI1 = null;
			if ( FieldINFO != null )
			{
				btPI1 = new byte[FieldINFO.Length];
				for ( int i=0; i < FieldINFO.Length; i++ )
					btPI1[i] = FieldINFO[i];
			}
			message.FieldINFO = btPI1;

			return message;
		}
	}

	[GuidAttribute("531D560A-BE18-4015-90C1-E2ACA4497266")]
	[ClassInterface( ClassInterfaceType.AutoDual )]
	public class AskColorIconYCbCr422Ex : ColorIconYCbCr422, IMessage, IParse
	{
		public AskColorIconYCbCr422Ex()
		{
			FieldFT = (byte)0x7E;

			byte[] btFC1 = {(byte)0x6D}; // 0x6D
			FieldFC = btFC1;

			byte[] btPD1 = {0x01}; // 0x01
			FieldPD = btPD1;
		}

		public AskColorIconYCbCr422Ex(
			Int16 index)
		{

			FieldFT = (byte)0x7E;

			byte[] btFC1 = {(byte)0x6D}; // 0x6D
			FieldFC = btFC1;

			byte[] btPD1 = {0x02}; // 0x02
			FieldPD = btPD1;

			// The index is written high byte first. The cast to UInt16 keeps the bit pattern of
			// negative values, e.g. 300 gives 0x01, 0x2C and -1 gives 0xFF, 0xFF.
			int nSize = 2;
			byte[] btINFO1 = new byte[nSize];

			btINFO1[0] = (byte)((UInt16)index >> 8);
			btINFO1[1] = (byte)((UInt16)index);

			// Two bytes fail the setter's 4-byte check, so nothing is decoded;
			// IconProgressiveIndex is set directly on the next line.
			FieldINFO = btINFO1;

			IconProgressiveIndex = index;
		}

		[DispId(50)]
		public new string ToString()
		{
			return "AskColorIconYCbCr422Ex";
		}

		[DispId(51)]
		public new Nit.Pelsario.Comm.Command.IMessage Clone()
		{
			// Built with the FieldPD 0x01 constructor, whose byte the copied FieldPD then
			// replaces. A copied two-byte FieldINFO does not refill IconProgressiveIndex.
			Nit.Pelsario.Comm.Command.AskColorIconYCbCr422Ex message = new Nit.Pelsario.Comm.Command.AskColorIconYCbCr422Ex();

			byte[] btPD1 = null;
			if ( FieldPD != null )
			{
				btPD1 = new byte[FieldPD.Length];
				for ( int i=0; i < FieldPD.Length; i++ )
					btPD1[i] = FieldPD[i];
			}
			message.FieldPD = btPD1;

			byte[] btPI1 = null;
			if ( FieldINFO != null )
			{
				btPI1 = new byte[FieldINFO.Length];
				for ( int i=0; i < FieldINFO.Length; i++ )
					btPI1[i] = FieldINFO[i];
			}
			message.FieldINFO = btPI1;

			return message;
		}
	}
}
