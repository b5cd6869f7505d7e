/*
 * Builds the buffer-size request frame, with type 126, function code 96 and a single PD byte of 0.
 * The constructor sets no INFO.
 */
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("75C3129A-AFF0-4713-AD31-61565590C3DB")]
	public class AskBuffer : Nit.Pelsario.Comm.Command.Buffer, Nit.Pelsario.Comm.Command.IMessage, Nit.Pelsario.Comm.Command.IParse
	{
		public AskBuffer()
		{
			base.FieldFT = 126;
			byte[] array = new byte[1];
			array[0] = 96;
			base.FieldFC = array;
			byte[] array2 = new byte[1];
			array2[0] = 0;
			base.FieldPD = array2;
		}
		[DispId(45)]
		public new string ToString()
		{
			return "AskBuffer";
		}
		[DispId(46)]
		public new IMessage Clone()
		{
			AskBuffer buffer = new AskBuffer();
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
