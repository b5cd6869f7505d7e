/*
 * Holds one menu entry decoded from INFO. Setting FieldINFO through this class with at least 14
 * bytes fills page, position, function, argument, text index and icon index, reading multi-byte
 * values high byte first.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("1FA06F29-FD6D-44b6-8C2A-B1018CB0F6FB")]
	public class MenuVoice : Nit.Pelsario.Comm.Command.Message, Nit.Pelsario.Comm.Command.IMessage, Nit.Pelsario.Comm.Command.IParse
	{
		private byte page_var;

		private byte position_var;

		private short function_var;

		private long argument_var;

		private short textIndex_var;

		private short iconIndex_var;

		[DispId(40)]
		public byte Page
		{
			get
			{
				return page_var;
			}
			internal set
			{
				page_var = value;
			}
		}
		[DispId(41)]
		public byte Position
		{
			get
			{
				return position_var;
			}
			internal set
			{
				position_var = value;
			}
		}
		[DispId(42)]
		public short Function
		{
			get
			{
				return function_var;
			}
			internal set
			{
				function_var = value;
			}
		}
		[DispId(43)]
		public long Argument
		{
			get
			{
				return argument_var;
			}
			internal set
			{
				argument_var = value;
			}
		}
		[DispId(44)]
		public short TextIndex
		{
			get
			{
				return textIndex_var;
			}
			internal set
			{
				textIndex_var = value;
			}
		}
		[DispId(45)]
		public short IconIndex
		{
			get
			{
				return iconIndex_var;
			}
			internal set
			{
				iconIndex_var = value;
			}
		}

		[DispId(46)]
		public new byte[] FieldINFO
		{
			get
			{
				return base.FieldINFO;
			}
			set
			{
				base.FieldINFO = value;
				// INFO with fewer than 14 bytes is stored but leaves every decoded property at its
				// old value.
				if (value != null && value.Length >= 14)
				{
					Page = FieldINFO[0];
					Position = FieldINFO[1];
					// Bytes are placed in reverse so that BitConverter, which reads the low byte
					// first on little-endian machines, gets the wire's high byte as the high byte:
					// INFO[2..3] = 01 2C gives Function 300.
					byte[] array = new byte[8];
					array[1] = FieldINFO[2];
					array[0] = FieldINFO[3];
					Function = BitConverter.ToInt16(array, 0);
					// Argument is the 6 bytes INFO[4..9] with the top two bytes zeroed, so it is
					// never negative: 00 00 00 01 00 00 gives 65536.
					array[7] = 0;
					array[6] = 0;
					array[5] = FieldINFO[4];
					array[4] = FieldINFO[5];
					array[3] = FieldINFO[6];
					array[2] = FieldINFO[7];
					array[1] = FieldINFO[8];
					array[0] = FieldINFO[9];
					Argument = BitConverter.ToInt64(array, 0);
					// Only array[0..1] are rewritten; ToInt16 reads just those two bytes, so the
					// leftover Argument bytes do not matter.
					array[1] = FieldINFO[10];
					array[0] = FieldINFO[11];
					TextIndex = BitConverter.ToInt16(array, 0);
					array[1] = FieldINFO[12];
					array[0] = FieldINFO[13];
					IconIndex = BitConverter.ToInt16(array, 0);
				}
			}
		}

		[DispId(47)]
		public new string ToString()
		{
			return "MenuVoice";
		}

		[DispId(48)]
		public new IMessage Clone()
		{
			// MemberwiseClone copies the decoded fields; the copied INFO is then assigned through
			// this class's FieldINFO, which decodes it again.
			MenuVoice menuVoice = (MenuVoice)MemberwiseClone();
			byte[] array = null;
			if (FieldPD != null)
			{
				array = new byte[FieldPD.Length];
				for (int i = 0; i < FieldPD.Length; i++)
				{
					array[i] = FieldPD[i];
				}
			}
			menuVoice.FieldPD = array;
			byte[] array2 = null;
			if (FieldINFO != null)
			{
				array2 = new byte[FieldINFO.Length];
				for (int j = 0; j < FieldINFO.Length; j++)
				{
					array2[j] = FieldINFO[j];
				}
			}
			menuVoice.FieldINFO = array2;
			return menuVoice;
		}
	}
}
