/*
 * Holds a message whose INFO bytes carry a 16-bit address followed by a one-byte key object. Both
 * values are decoded whenever FieldINFO is assigned, so AddressValue and KeyObject stay in step
 * with the raw bytes. The Ask, Execute and Response subclasses set the header bytes and reuse this
 * setter.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("3FCB5210-93FB-47d5-B873-7D94D160C7AA")]
	public class Address : Nit.Pelsario.Comm.Command.Message, Nit.Pelsario.Comm.Command.IMessage, Nit.Pelsario.Comm.Command.IParse
	{
		private short address_var;

		private short keyObject_var;

		[DispId(40)]
		public short AddressValue
		{
			get
			{
				return address_var;
			}
			internal set
			{
				address_var = value;
			}
		}
		[DispId(70)]
		public short KeyObject
		{
			get
			{
				return keyObject_var;
			}
			internal set
			{
				keyObject_var = value;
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
				// Arrays shorter than three bytes are still stored, but AddressValue and KeyObject
				// keep their earlier values. Any bytes past the third are ignored.
				if (value != null && value.Length >= 3)
				{
					// INFO holds the address high byte first, so the bytes are swapped for
					// BitConverter on a little-endian host. For example, 0x12 0x34 gives 0x1234.
					byte[] array = new byte[2];
					array[1] = FieldINFO[0];
					array[0] = FieldINFO[1];
					AddressValue = (short)BitConverter.ToUInt16(array, 0);
					KeyObject = (short)FieldINFO[2];
				}
			}
		}

		[DispId(42)]
		public new string ToString()
		{
			return "Address";
		}

		[DispId(43)]
		public new IMessage Clone()
		{
			Address address = new Address();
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
