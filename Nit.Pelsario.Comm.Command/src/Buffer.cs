/*
 * Holds a message whose first two INFO bytes are a 16-bit buffer size, high byte first. The size
 * is decoded into Size whenever FieldINFO is assigned. AskBuffer requests the size and
 * ResponseBuffer encodes it.
 */
using Nit.Pelsario.ByteArrayEditor;
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("E2245E96-EB1D-42f4-BB2B-3A4DD19CB5F1")]
	public class Buffer : Nit.Pelsario.Comm.Command.Message, Nit.Pelsario.Comm.Command.IMessage, Nit.Pelsario.Comm.Command.IParse
	{
		private short buffer_size;

		[DispId(40)]
		public short Size
		{
			get
			{
				return buffer_size;
			}
			internal set
			{
				buffer_size = value;
			}
		}
		[DispId(41)]
		public new byte[] FieldINFO
		{
			get
			{
				return base.FieldINFO;
			}
			set
			{
				base.FieldINFO = value;
				// With fewer than two bytes, Size keeps its earlier value. Bytes after the second
				// are ignored.
				if (value != null && value.Length >= 2)
				{
					// On a little-endian host the swap makes bytes 0x01 0xF4 decode to 500. The
					// cast to short wraps sizes above 32767, so 0xFFFF becomes -1.
					byte[] array = new byte[2];
					array[1] = FieldINFO[0];
					array[0] = FieldINFO[1];
					Size = (short)BitConverter.ToUInt16(array, 0);
				}
			}
		}

		[DispId(42)]
		public new string ToString()
		{
			return "Buffer";
		}

		[DispId(43)]
		public new IMessage Clone()
		{
			Buffer buffer = new Buffer();
			byte[] array = null;
			if (FieldPD != null)
			{
				array = new byte[FieldPD.Length];
				for (int i = 0; i < FieldPD.Length; i++)
				{
					array[i] = FieldPD[i];
				}
			}
			buffer.FieldPD = array;
			byte[] array2 = null;
			if (FieldINFO != null)
			{
				array2 = new byte[FieldINFO.Length];
				for (int j = 0; j < FieldINFO.Length; j++)
				{
					array2[j] = FieldINFO[j];
				}
			}
			buffer.FieldINFO = array2;
			return buffer;
		}
	}
}
