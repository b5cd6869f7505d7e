/*
 * Builds erase messages on top of Message: Erase adds only a name and a Clone. Its three
 * subclasses preset FieldFT 0x7D and FieldFC 0x09 and differ in one FieldPD byte and their
 * payload: none for 0x00, an erase code for 0x01, and an erase code plus a 16-bit object index
 * (high byte first) for 0x03. ExecuteEraseEx and ExecuteEraseExx decode FieldINFO in a hiding
 * setter and encode it in Init. Init writes base.FieldINFO directly and sets the properties
 * itself. Every Clone creates a default instance and copies FieldPD and FieldINFO into new arrays.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[GuidAttribute("528C4180-382C-4507-BDCD-1D0DB3EC7899")]
	public class Erase : Nit.Pelsario.Comm.Command.Message, IMessage, IParse
	{
		[DispId(40)]
		public new string ToString()
		{
			return "Erase";
		}

		[DispId(41)]
		public new Nit.Pelsario.Comm.Command.IMessage Clone()
		{
			// Erase has no constructor of its own, so FieldFT and FieldFC are not copied from this
			// instance; only FieldPD and FieldINFO are carried over.
			Nit.Pelsario.Comm.Command.Erase message = new Nit.Pelsario.Comm.Command.Erase();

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

	[ClassInterface( ClassInterfaceType.AutoDual )]
	[GuidAttribute("2215222E-4653-44df-9534-F89A7194540C")]
	public class ExecuteErase : Erase, IMessage, IParse
	{
		public ExecuteErase()
		{
			FieldFT = (byte)0x7D;

			byte[] btFC1 = {0x09};
			FieldFC = btFC1;

			byte[] btPD1 = {0x00};
			FieldPD = btPD1;
		}

		[DispId(50)]
		public new string ToString()
		{
			return "ExecuteErase";
		}

		[DispId(51)]
		public new Nit.Pelsario.Comm.Command.IMessage Clone()
		{
			Nit.Pelsario.Comm.Command.ExecuteErase message = new Nit.Pelsario.Comm.Command.ExecuteErase();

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

	[GuidAttribute("83EB6517-D95D-4366-A526-1E9A7CDE97FB")]
	[ClassInterface( ClassInterfaceType.AutoDual )]
	public class ExecuteEraseEx : Nit.Pelsario.Comm.Command.Erase, IMessage, IParse
	{
		byte bEraseCode;

		[DispId(50)]
		public byte EraseCode
		{
			get { return bEraseCode; }
			internal set { bEraseCode = value; }
		}

		/// <summary>
		/// Stores the bytes, then takes EraseCode from byte 0; null or empty input leaves EraseCode
		/// unchanged. This hides the base property, so only assignments through an ExecuteEraseEx
		/// reference decode.
		/// </summary>
		[DispId(51)]
		public new byte[] FieldINFO
		{
			get
			{
				return base.FieldINFO;
			}
			set
			{
				base.FieldINFO = value;
				if ( value != null && value.Length > 0 )
				{
					EraseCode = base.FieldINFO[0];
				}
			}
		}

		public ExecuteEraseEx()
		{
			FieldFT = (byte)0x7D;

			byte[] btFC1 = {0x09};
			FieldFC = btFC1;

			byte[] btPD1 = {0x01};
			FieldPD = btPD1;

			// A one-byte zero payload, which the setter decodes to EraseCode 0.
			byte[] btPI1 = new byte[1];
			FieldINFO = btPI1;
		}

		/// <summary>
		/// this() runs first to set the header and default payload, then Init replaces the payload.
		/// </summary>
		public ExecuteEraseEx(
			byte eraseCode) : this()
		{

			Init(eraseCode);
		}

		[DispId(52)]
		public void Init(
			byte eraseCode)
		{

			// Assigning base.FieldINFO skips this class's decoder, so EraseCode is set explicitly
			// below.
			byte[] btPI1 = {eraseCode};
			base.FieldINFO = btPI1;

			EraseCode = eraseCode;
		}

		[DispId(53)]
		public new string ToString()
		{
			return "ExecuteEraseEx";
		}

		[DispId(54)]
		public new Nit.Pelsario.Comm.Command.IMessage Clone()
		{
			Nit.Pelsario.Comm.Command.ExecuteEraseEx message = new Nit.Pelsario.Comm.Command.ExecuteEraseEx();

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
			// Goes through the decoding setter, so the clone's EraseCode is refilled when the
			// copied payload is non-empty.
			message.FieldINFO = btPI1;

			return message;
		}
	}

	[GuidAttribute("91CFBCB0-68AF-4F81-8E66-DC1842DF35D9")]
	[ClassInterface( ClassInterfaceType.AutoDual )]
	public class ExecuteEraseExx : Nit.Pelsario.Comm.Command.Erase, IMessage, IParse
	{
		byte bEraseCode;
		Int16 shObjIndex;

		[DispId(50)]
		public byte EraseCode
		{
			get { return bEraseCode; }
			internal set { bEraseCode = value; }
		}

		[DispId(51)]
		public Int16 ObjIndex
		{
			get { return shObjIndex; }
			internal set { shObjIndex = value; }
		}

		/// <summary>
		/// With at least 3 bytes, reads EraseCode from byte 0 and ObjIndex from bytes 1 and 2, high
		/// byte first; e.g. {0x05, 0x01, 0x2C} gives code 5 and index 300. Shorter or null input
		/// leaves both properties unchanged.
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
				byte[] b = new byte[2];
				if ( value != null && value.Length >= 3 )
				{
					EraseCode = FieldINFO[0];
					// Reversed into b because BitConverter reads in host byte order; on a
					// little-endian host byte 1 becomes the high byte.
					b[1] = FieldINFO[1];
					b[0] = FieldINFO[2];
					ObjIndex = BitConverter.ToInt16(b, 0);
				}
			}
		}

		public ExecuteEraseExx()
		{
			FieldFT = (byte)0x7D;

			byte[] btFC1 = {0x09};
			FieldFC = btFC1;

			byte[] btPD1 = {0x03};
			FieldPD = btPD1;

			byte[] btPI1 = new byte[3];
			FieldINFO = btPI1;
		}

		/// <summary>
		/// objIndex is cast to short without a range check, keeping its bit pattern. For example,
		/// 40000 (0x9C40) becomes -25536, is written as 0x9C, 0x40, and reads back as ObjIndex
		/// -25536.
		/// </summary>
		public ExecuteEraseExx(
			byte eraseCode,
			UInt16 objIndex) : this()
		{

			Init(eraseCode, (short)objIndex);
		}

		[DispId(53)]
		public void Init(
			byte eraseCode,
			short objIndex)
		{

			byte[] btPI1 = new byte[3];
			btPI1[0] = eraseCode;
			btPI1[1] = (byte)((UInt16)objIndex >> 8);
			btPI1[2] = (byte)((UInt16)objIndex);
			// Bypasses the decoding setter, so both properties are assigned directly afterwards.
			base.FieldINFO = btPI1;

			EraseCode = eraseCode;
			ObjIndex = objIndex;
		}

		[DispId(54)]
		public new string ToString()
		{
			return "ExecuteEraseExx";
		}

		[DispId(55)]
		public new Nit.Pelsario.Comm.Command.IMessage Clone()
		{
			Nit.Pelsario.Comm.Command.ExecuteEraseExx message = new Nit.Pelsario.Comm.Command.ExecuteEraseExx();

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
