/*
 * Builds the command frame that sends a font-height list, with type 125 and function code 120. The
 * parameterless constructor sets only the header. Init sets PD from the list length and INFO from
 * a copy of the list.
 */
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("4B4C339F-6966-4ed4-A843-4C11D1DF391C")]
	public class ExecuteAvailableFonts : Nit.Pelsario.Comm.Command.AvailableFonts, Nit.Pelsario.Comm.Command.IMessage, Nit.Pelsario.Comm.Command.IParse
	{
		public ExecuteAvailableFonts()
		{
			base.FieldFT = 125;
			byte[] array = new byte[1];
			array[0] = 120;
			base.FieldFC = array;
		}

		/// <summary>
		/// The array is passed by ref, but Init only reads it and never replaces the caller's
		/// array.
		/// </summary>
		public ExecuteAvailableFonts(byte[] availableFontsHeight)
		{
			Init(ref availableFontsHeight);
		}

		[DispId(45)]
		public void Init(ref byte[] availableFontsHeight)
		{
			base.FieldFT = 125;
			byte[] array = new byte[1];
			array[0] = 120;
			base.FieldFC = array;
			if (availableFontsHeight != null)
			{
				// PD holds the four bytes of the int length in host byte order. For example, 5
				// heights give 05 00 00 00 on a little-endian host.
				byte[] array2 = System.BitConverter.GetBytes(availableFontsHeight.Length);
				base.FieldPD = array2;
				byte[] array3 = new byte[availableFontsHeight.Length];
				for (int i = 0; i < availableFontsHeight.Length; i++)
				{
					array3[i] = availableFontsHeight[i];
				}
				// Assigning through base reaches the AvailableFonts setter, which fills
				// AvailableFontsHeight from these bytes.
				base.FieldINFO = array3;
			}
			else
			{
				// When the list is null, PD keeps whatever value it had before, while the height
				// list and INFO are both cleared.
				AvailableFontsHeight = null;
				base.FieldINFO = null;
			}
		}
		[DispId(46)]
		public new string ToString()
		{
			return "ExecuteAvailableFonts";
		}
		[DispId(47)]
		public new IMessage Clone()
		{
			ExecuteAvailableFonts availableFonts = new ExecuteAvailableFonts();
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
