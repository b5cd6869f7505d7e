/*
 * Builds the request frame for the font-height list, with type 126, function code 120 and a single
 * PD byte of 0. The reply data is left to the AvailableFonts INFO setter.
 */
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("DF25F1C1-C4F5-4b8c-AD31-244F7075CAAA")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class AskAvailableFonts : Nit.Pelsario.Comm.Command.AvailableFonts, Nit.Pelsario.Comm.Command.IMessage, Nit.Pelsario.Comm.Command.IParse
	{
		public AskAvailableFonts()
		{
			base.FieldFT = 126;
			byte[] array = new byte[1];
			array[0] = 120;
			base.FieldFC = array;
			byte[] array2 = new byte[1];
			array2[0] = 0;
			base.FieldPD = array2;
		}
		[DispId(45)]
		public new string ToString()
		{
			return "AskAvailableFonts";
		}
		[DispId(46)]
		public new IMessage Clone()
		{
			AskAvailableFonts availableFonts = new AskAvailableFonts();
			byte[] array = null;
			if (FieldPD != null)
			{
				array = new byte[FieldPD.Length];
				for (int i = 0; i < FieldPD.Length; i++)
				{
					array[i] = FieldPD[i];
				}
			}
			availableFonts.FieldPD = array;
			byte[] array2 = null;
			if (FieldINFO != null)
			{
				array2 = new byte[FieldINFO.Length];
				for (int j = 0; j < FieldINFO.Length; j++)
				{
					array2[j] = FieldINFO[j];
				}
			}
			availableFonts.FieldINFO = array2;
			return availableFonts;
		}
	}
}
