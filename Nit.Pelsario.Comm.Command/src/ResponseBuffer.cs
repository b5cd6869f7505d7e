/*
 * Builds the reply frame that reports a buffer size, with type 127, function code 96 and PD 2 for
 * two INFO bytes. The parameterless constructor sets INFO to two zero bytes, which the Buffer
 * setter decodes as a size of 0.
 */
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("861A0555-83FD-4ef5-A4F6-FA97DB1A8D86")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ResponseBuffer : Nit.Pelsario.Comm.Command.Buffer, Nit.Pelsario.Comm.Command.IMessage, Nit.Pelsario.Comm.Command.IParse
	{
		public ResponseBuffer()
		{
			base.FieldFT = 127;
			byte[] array = new byte[1];
			array[0] = 96;
			base.FieldFC = array;
			byte[] array2 = new byte[1];
			array2[0] = 2;
			base.FieldPD = array2;
			byte[] fieldINFO = new byte[2];
			base.FieldINFO = fieldINFO;
		}

		/// <summary>
		/// The cast keeps the bits, so a size of 40000 becomes -25536 as a short and is still sent
		/// as 0x9C 0x40.
		/// </summary>
		public ResponseBuffer(ushort size)
		{
			Init((short)size);
		}

		[DispId(45)]
		public void Init(short size)
		{
			base.FieldFT = 127;
			byte[] array = new byte[1];
			array[0] = 96;
			base.FieldFC = array;
			byte[] array2 = new byte[1];
			array2[0] = 2;
			base.FieldPD = array2;
			byte[] array3 = new byte[2];
			array3[0] = (byte)(size >> 8);
			array3[1] = (byte)size;
			base.FieldINFO = array3;
			Size = size;
		}

		[DispId(46)]
		public new string ToString()
		{
			return "ResponseBuffer";
		}

		[DispId(47)]
		public new IMessage Clone()
		{
			ResponseBuffer responseBuffer = new ResponseBuffer();
			byte[] array = null;
			if (FieldPD != null)
			{
				array = new byte[FieldPD.Length];
				for (int i = 0; i < FieldPD.Length; i++)
				{
					array[i] = FieldPD[i];
				}
			}
			responseBuffer.FieldPD = array;
			byte[] array2 = null;
			if (FieldINFO != null)
			{
				array2 = new byte[FieldINFO.Length];
				for (int j = 0; j < FieldINFO.Length; j++)
				{
					array2[j] = FieldINFO[j];
				}
			}
			responseBuffer.FieldINFO = array2;
			return responseBuffer;
		}
	}
}
