/*
 * Builds the address request frame with type 126, function code 142 and a single PD byte of 0. The
 * constructor sets no INFO.
 */
using System.Runtime.InteropServices;
namespace Nit.Pelsario.Comm.Command
{
	[Guid("041284D5-3B19-4a54-B28B-C6953AB4AB69")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class AskAddress : Nit.Pelsario.Comm.Command.Address, Nit.Pelsario.Comm.Command.IMessage, Nit.Pelsario.Comm.Command.IParse
	{
		public AskAddress()
		{
			base.FieldFT = 126;
			byte[] array = new byte[1];
			array[0] = 142;
			base.FieldFC = array;
			byte[] array2 = new byte[1];
			array2[0] = 0;
			base.FieldPD = array2;
		}
		[DispId(45)]
		public new string ToString()
		{
			return "AskAddress";
		}
		[DispId(46)]
		public new IMessage Clone()
		{
			AskAddress address = new AskAddress();
			byte[] array = null;
			if (FieldPD != null)
			{
				array = new byte[FieldPD.Length];
				for (int i = 0; i < FieldPD.Length; i++)
				{
					array[i] = FieldPD[i];
				}
			}
			address.FieldPD = array;
			byte[] array2 = null;
			if (FieldINFO != null)
			{
				array2 = new byte[FieldINFO.Length];
				for (int j = 0; j < FieldINFO.Length; j++)
				{
					array2[j] = FieldINFO[j];
				}
			}
			address.FieldINFO = array2;
			return address;
		}
	}
}
