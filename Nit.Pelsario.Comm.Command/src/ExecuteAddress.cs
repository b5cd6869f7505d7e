/*
 * Builds the command frame that carries an address and a key object, with type 125, function code
 * 142 and PD 3 for three INFO bytes. The parameterless constructor sets INFO to three zero bytes,
 * which the Address setter decodes as address 0 and key 0.
 */
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("7CAD922D-F20C-4171-9E5D-98D38236E1DF")]
	public class ExecuteAddress : Nit.Pelsario.Comm.Command.Address, Nit.Pelsario.Comm.Command.IMessage, Nit.Pelsario.Comm.Command.IParse
	{
		public ExecuteAddress()
		{
			base.FieldFT = 125;
			byte[] array = new byte[1];
			array[0] = 142;
			base.FieldFC = array;
			byte[] array2 = new byte[1];
			array2[0] = 3;
			base.FieldPD = array2;
			byte[] fieldINFO = new byte[3];
			base.FieldINFO = fieldINFO;
		}

		/// <summary>
		/// A ushort above 32767 turns negative when cast to short, but its bit pattern is kept, so
		/// 0xABCD still encodes as the bytes 0xAB 0xCD.
		/// </summary>
		public ExecuteAddress(ushort address, byte keyObj)
		{
			Init((short)address, keyObj);
		}

		[DispId(45)]
		public void Init(short address, byte keyObj)
		{
			base.FieldFT = 125;
			byte[] array = new byte[1];
			array[0] = 142;
			base.FieldFC = array;
			byte[] array2 = new byte[1];
			array2[0] = 3;
			base.FieldPD = array2;
			byte[] array3 = new byte[3];
			array3[0] = (byte)(address >> 8);
			array3[1] = (byte)address;
			array3[2] = keyObj;
			base.FieldINFO = array3;
			AddressValue = address;
			KeyObject = (short)keyObj;
		}

		[DispId(47)]
		public new string ToString()
		{
			return "ExecuteAddress";
		}

		[DispId(48)]
		public new IMessage Clone()
		{
			ExecuteAddress executeAddress = new ExecuteAddress();
			byte[] array = null;
			if (FieldPD != null)
			{
				array = new byte[FieldPD.Length];
				for (int i = 0; i < FieldPD.Length; i++)
				{
					array[i] = FieldPD[i];
				}
			}
			executeAddress.FieldPD = array;
			byte[] array2 = null;
			if (FieldINFO != null)
			{
				array2 = new byte[FieldINFO.Length];
				for (int j = 0; j < FieldINFO.Length; j++)
				{
					array2[j] = FieldINFO[j];
				}
			}
			executeAddress.FieldINFO = array2;
			return executeAddress;
		}
	}
}
