/*
 * Builds three Skin messages that share FieldFC 0x64. ResponseSkinEx (FieldFT 0x7F) and
 * ExecuteSkinEx (FieldFT 0x7D) carry a 10-byte FieldINFO: a skin code, three version bytes and two
 * 24-bit colors. ExecuteSkin (FieldFT 0x7D, FieldPD 0x04) carries only the first 4 of those bytes.
 * Each default constructor sets the header and a zero-filled payload of the right size. The
 * parameterized constructors chain to it and then call Init, which rewrites FieldFC, FieldPD and
 * FieldINFO and sets the Skin properties from the arguments. Clone builds a default instance and
 * copies FieldPD and FieldINFO into new arrays.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[GuidAttribute("BA632612-FDEE-4b21-A40E-C69DC4DCD490")]
	[ClassInterface( ClassInterfaceType.AutoDual )]
	public class ResponseSkinEx : Nit.Pelsario.Comm.Command.Skin, IMessage, IParse
	{
		
		public ResponseSkinEx()
		{
			FieldFT = (byte)0x7F;

			byte[] btFC1 = {(byte)0x64}; // 0x64
			FieldFC = btFC1;

			// The final FieldPD byte, 0x0A, equals the 10-byte FieldINFO length built below;
			// ExecuteSkin pairs 0x04 with 4 bytes the same way.
			byte[] btPD1 = {0x05, 0x00, 0x0A}; // 0x05, 0x00, 0x0A
			FieldPD = btPD1;

			// Zero-filled so FieldINFO has its final length before any Init call.
			byte[] btINFO1 = new byte[10];

			FieldINFO = btINFO1;
		}

		public ResponseSkinEx(
			byte btSkinCode,
			byte version, byte release, byte build,
			uint bgcolor, uint fgcolor) : this()
		{

			Init(btSkinCode, version, release, build, bgcolor, fgcolor);
		}

		[DispId(50)]
		public void Init(
			byte btSkinCode,
			byte version,
			byte release,
			byte build,
			uint bgcolor,
			uint fgcolor)
		{
			
			// FieldFC and FieldPD are set again, so Init restores the full header even on an
			// instance whose fields were changed after construction.
			byte[] btFC1 = {(byte)0x64}; // 0x64
			FieldFC = btFC1;

			byte[] btPD1 = {0x05, 0x00, 0x0A}; // 0x05, 0x00, 0x0A
			FieldPD = btPD1;

			byte[] btINFO1 = new byte[10];

			btINFO1[0] = btSkinCode;
			btINFO1[1] = version;
			btINFO1[2] = release;
			btINFO1[3] = build;
			// Colors are written as 24 bits, high byte first, and the top byte of the uint is
			// dropped; e.g. 0xFF112233 and 0x00112233 both give 0x11, 0x22, 0x33.
			btINFO1[4] = (byte)(bgcolor >> 16);
			btINFO1[5] = (byte)(bgcolor >> 8);
			btINFO1[6] = (byte)(bgcolor);
			btINFO1[7] = (byte)(fgcolor >> 16);
			btINFO1[8] = (byte)(fgcolor >> 8);
			btINFO1[9] = (byte)(fgcolor);

			FieldINFO = btINFO1;

			// Set after FieldINFO, so these hold the arguments whatever the FieldINFO assignment
			// does to them.
			BTSkinCode = btSkinCode;
			Version = version;
			Release = release;
			Build = build;
			BGColor = bgcolor;
			FGColor = fgcolor;
		}

		[DispId(51)]
		public new string ToString()
		{
			return "ResponseSkinEx";
		}

		[DispId(52)]
		public new Nit.Pelsario.Comm.Command.IMessage Clone()
		{
			// Only FieldPD and FieldINFO are copied; this method assigns none of the clone's Skin
			// properties.
			Nit.Pelsario.Comm.Command.ResponseSkinEx message = new Nit.Pelsario.Comm.Command.ResponseSkinEx();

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

	[GuidAttribute("7C67D9EB-1E85-411e-A8CA-5AA5FE679141")]
	[ClassInterface( ClassInterfaceType.AutoDual )]
	public class ExecuteSkin : Nit.Pelsario.Comm.Command.Skin, IMessage, IParse
	{

		public ExecuteSkin()
		{
			FieldFT = (byte)0x7D;

			byte[] btFC1 = {(byte)0x64}; // 0x64
			FieldFC = btFC1;

			byte[] btPD1 = {0x04}; // 0x04
			FieldPD = btPD1;

			byte[] btINFO1 = new byte[4];

			FieldINFO = btINFO1;
		}

		public ExecuteSkin(
			byte btSkinCode,
			byte version, byte release, byte build) : this()
		{

			Init(btSkinCode, version, release, build);
		}

		/// <summary>
		/// Same layout as the first four bytes of the 10-byte form; no colors are sent.
		/// </summary>
		[DispId(50)]
		public void Init(
			byte btSkinCode,
			byte version,
			byte release,
			byte build)
		{

			byte[] btFC1 = {(byte)0x64}; // 0x64
			FieldFC = btFC1;

			byte[] btPD1 = {0x04}; // 0x04
			FieldPD = btPD1;

			byte[] btINFO1 = new byte[4];

			btINFO1[0] = btSkinCode;
			btINFO1[1] = version;
			btINFO1[2] = release;
			btINFO1[3] = build;

			FieldINFO = btINFO1;

			BTSkinCode = btSkinCode;
			Version = version;
			Release = release;
			Build = build;
		}

		[DispId(51)]
		public new string ToString()
		{
			return "ExecuteSkin";
		}

		[DispId(52)]
		public new Nit.Pelsario.Comm.Command.IMessage Clone()
		{
			Nit.Pelsario.Comm.Command.ExecuteSkin message = new Nit.Pelsario.Comm.Command.ExecuteSkin();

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

	[GuidAttribute("438CFCF6-3961-48b5-926C-E7D7703B5519")]
	[ClassInterface( ClassInterfaceType.AutoDual )]
	public class ExecuteSkinEx : Nit.Pelsario.Comm.Command.Skin, IMessage, IParse
	{

		public ExecuteSkinEx()
		{
			FieldFT = (byte)0x7D;

			byte[] btFC1 = {(byte)0x64}; // 0x64
			FieldFC = btFC1;

			byte[] btPD1 = {0x05, 0x00, 0x0A}; // 0x05, 0x00, 0x0A
			FieldPD = btPD1;

			byte[] btINFO1 = new byte[10];

			FieldINFO = btINFO1;
		}

		public ExecuteSkinEx(
			byte btSkinCode,
			byte version, byte release, byte build,
			uint bgcolor, uint fgcolor) : this()
		{

			Init(btSkinCode, version, release, build, bgcolor, fgcolor);
		}

		/// <summary>
		/// Identical to ResponseSkinEx.Init. Init leaves FieldFT alone, so only the value set by
		/// the constructor tells the two messages apart.
		/// </summary>
		[DispId(50)]
		public void Init(
			byte btSkinCode,
			byte version,
			byte release,
			byte build,
			uint bgcolor,
			uint fgcolor)
		{
			
			byte[] btFC1 = {(byte)0x64}; // 0x64
			FieldFC = btFC1;

			byte[] btPD1 = {0x05, 0x00, 0x0A}; // 0x05, 0x00, 0x0A
			FieldPD = btPD1;

			byte[] btINFO1 = new byte[10];

			btINFO1[0] = btSkinCode;
			btINFO1[1] = version;
			btINFO1[2] = release;
			btINFO1[3] = build;
			btINFO1[4] = (byte)(bgcolor >> 16);
			btINFO1[5] = (byte)(bgcolor >> 8);
			btINFO1[6] = (byte)(bgcolor);
			btINFO1[7] = (byte)(fgcolor >> 16);
			btINFO1[8] = (byte)(fgcolor >> 8);
			btINFO1[9] = (byte)(fgcolor);

			FieldINFO = btINFO1;

			BTSkinCode = btSkinCode;
			Version = version;
			Release = release;
			Build = build;
			BGColor = bgcolor;
			FGColor = fgcolor;
		}

		[DispId(51)]
		public new string ToString()
		{
			return "ExecuteSkinEx";
		}

		[DispId(52)]
		public new Nit.Pelsario.Comm.Command.IMessage Clone()
		{
			Nit.Pelsario.Comm.Command.ExecuteSkinEx message = new Nit.Pelsario.Comm.Command.ExecuteSkinEx();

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
