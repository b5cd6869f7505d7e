/*
 * Builds the Response frame (FT 127, FC 120) that lists the available font heights, one byte per
 * font in INFO, with PD[0] holding their count.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("C7E052DB-0EA3-44b0-98B6-3B3723514F70")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ResponseAvailableFonts : Nit.Pelsario.Comm.Command.AvailableFonts, Nit.Pelsario.Comm.Command.IMessage, Nit.Pelsario.Comm.Command.IParse
	{
		public ResponseAvailableFonts()
		{
			base.FieldFT = 127;
			byte[] array = new byte[1];
			array[0] = 120;
			base.FieldFC = array;
		}

		public ResponseAvailableFonts(byte[] availableFontsHeight)
		{
			Init(ref availableFontsHeight);
		}

		[DispId(45)]
		public void Init(ref byte[] availableFontsHeight)
		{
			base.FieldFT = 127;
			byte[] array = new byte[1];
			array[0] = 120;
			base.FieldFC = array;
			// Heights {8, 16, 24} give PD {3} and INFO {8, 16, 24}. The count is cast to a byte,
			// so 256 heights would give PD 0.
			if (availableFontsHeight != null)
			{
				byte[] array2 = new byte[1];
				array2[0] = (byte)availableFontsHeight.Length;
				base.FieldPD = array2;
				// INFO gets its own copy, so later changes to the caller's array do not alter the
				// frame.
				byte[] array3 = new byte[availableFontsHeight.Length];
				for (int i = 0; i < availableFontsHeight.Length; i++)
				{
					array3[i] = availableFontsHeight[i];
				}
				base.FieldINFO = array3;
				AvailableFontsHeight = array3;
			}
			else
			{
				// On null, INFO and the heights are cleared, but PD keeps whatever it held.
				AvailableFontsHeight = null;
				base.FieldINFO = null;
			}
		}
		[DispId(46)]
		public new string ToString()
		{
			return "ResponseAvailableFonts";
		}
		[DispId(47)]
		public new IMessage Clone()
		{
			// The parameterless constructor sets FT and FC; PD and INFO are then copied.
			ResponseAvailableFonts availableFonts = new ResponseAvailableFonts();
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
