/*
 * Builds the reply frame that carries an address and a key object, with type 127, function code
 * 142 and PD 3 for three INFO bytes. The parameterless constructor sets INFO to three zero bytes,
 * which the Address setter decodes as address 0 and key 0.
 */
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("3E77EB7F-F657-4f1f-B26D-8671F6441D4A")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ResponseAddress : Nit.Pelsario.Comm.Command.Address, Nit.Pelsario.Comm.Command.IMessage, Nit.Pelsario.Comm.Command.IParse
	{
		public ResponseAddress()
		{
			base.FieldFT = 127;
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
		/// The ushort-to-short cast keeps the bits. For example, 0x8001 is stored as -32767 but
		/// still sends the bytes 0x80 0x01.
		/// </summary>
		public ResponseAddress(ushort address, byte keyObj)
		{
			Init((short)address, keyObj);
		}

		[DispId(45)]
		public void Init(short address, byte keyObj)
		{
			base.FieldFT = 127;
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
			return "ResponseAddress";
		}

		[DispId(48)]
		public new IMessage Clone()
		{
			// The copy starts from the reply header set by the constructor. Its three zero INFO
			// bytes are then replaced by a copy of this instance's INFO.
			ResponseAddress responseAddress = new ResponseAddress();
			byte[] array = null;
			if (FieldPD != null)
			{
				array = new byte[FieldPD.Length];
				for (int i = 0; i < FieldPD.Length; i++)
				{
					array[i] = FieldPD[i];
				}
			}
			responseAddress.FieldPD = array;
			byte[] array2 = null;
			if (FieldINFO != null)
			{
				array2 = new byte[FieldINFO.Length];
				for (int j = 0; j < FieldINFO.Length; j++)
				{
					array2[j] = FieldINFO[j];
				}
			}
			responseAddress.FieldINFO = array2;
			return responseAddress;
		}
	}
}
