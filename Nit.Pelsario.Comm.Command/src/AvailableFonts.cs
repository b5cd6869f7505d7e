/*
 * Holds a message whose INFO bytes are a list of font heights, one byte each. The list is mirrored
 * into AvailableFontsHeight whenever FieldINFO is assigned, and the Ask and Execute subclasses
 * reuse this setter.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("FE7F8057-312C-4c54-AE57-F86F54A59CCC")]
	public class AvailableFonts : Nit.Pelsario.Comm.Command.Message, Nit.Pelsario.Comm.Command.IMessage, Nit.Pelsario.Comm.Command.IParse
	{
		private byte[] availableFontsHeight_var;

		[DispId(40)]
		public byte[] AvailableFontsHeight
		{
			get
			{
				return availableFontsHeight_var;
			}
			internal set
			{
				availableFontsHeight_var = value;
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
				// The setter copies the array instead of sharing it, so changing INFO bytes in
				// place later leaves AvailableFontsHeight unchanged. An empty array gives an empty
				// list, and null clears the list.
				if (base.FieldINFO != null)
				{
					AvailableFontsHeight = new byte[base.FieldINFO.Length];
					for (int i = 0; i < base.FieldINFO.Length; i++)
					{
						AvailableFontsHeight[i] = base.FieldINFO[i];
					}
				}
				else
				{
					AvailableFontsHeight = null;
				}
			}
		}

		[DispId(42)]
		public new string ToString()
		{
			return "AvailableFonts";
		}

		[DispId(43)]
		public new IMessage Clone()
		{
			AvailableFonts availableFonts = new AvailableFonts();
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
