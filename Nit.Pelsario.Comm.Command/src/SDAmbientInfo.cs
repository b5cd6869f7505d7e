/*
 * Base for ambient-info messages: keeps Id_amb_pf, Address_amb_pf, AddressType and Text in step
 * with the INFO bytes. Assigning INFO parses the fields out of it. Init and InitAsk go the other
 * way: they pack the fields into INFO through UpdateFieldINFO, which then calls CalculateFCS. An
 * Ask message sends only the id byte, and only when the first PD byte is non-zero.
 */
using System;
using System.Runtime.InteropServices;

using Nit.Pelsario.ByteArrayEditor;
using Microsoft.Win32;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Summary description for SDAmbientInfo.
	/// </summary>
	[
		Guid("74E5A56C-BB19-4eb9-A268-EA47A5427F27")
	]	

	public class SDAmbientInfo : Message
	{
		[DispId(40)]
		public byte Id_amb_pf;
		[DispId(41)]
		public ushort Address_amb_pf;
		[DispId(42)]
		public AddressTypeEnum AddressType;
		[DispId(43)]
		public ushort Text;
		#region Constructors
		public SDAmbientInfo()
		{

		}
		/// <summary>
		/// Copies the header and INFO of another message. The four fields are not copied directly
		/// but re-parsed when INFO is assigned, so if INFO is under six bytes only Id_amb_pf
		/// follows.
		/// </summary>
		protected SDAmbientInfo(SDAmbientInfo ai)
		{
			this.FieldFT = ai.FieldFT;
			this.FieldFC = ai.FieldFC;
			this.FieldPD = ai.FieldPD;
			this.FieldINFO = ai.FieldINFO;
			this.FieldFCS = ai.FieldFCS;
		}
		#endregion
		[DispId(49)]
		public override byte[] FieldINFO 
		{
			get
			{
				return base.FieldINFO;
			}
			set
			{
				base.FieldINFO = value;
				if(value != null && value.Length >= 1)
				{
					this.Id_amb_pf = value[0];
					// Sixteen-bit values are big-endian on the wire. On a little-endian host,
					// {0x07, 0x12, 0x34, 0x02, 0x00, 0x2A} gives id 7, address 0x1234, type 2 and
					// Text 42.
					if(value.Length >= 6)
					{
						byte[] tmp = new byte[2];

						tmp[1] = value[1];
						tmp[0] = value[2];
						this.Address_amb_pf = BitConverter.ToUInt16(tmp,0);
						this.AddressType = (AddressTypeEnum)value[3];
						tmp[1] = value[4];
						tmp[0] = value[5];
						this.Text = BitConverter.ToUInt16(tmp,0);
					}
				}
			}
		}
		[DispId(50)]
		public virtual void Init(byte id_amb_pf, ushort address_amb_pf, AddressTypeEnum address_type, ushort text)
		{
			this.Id_amb_pf = id_amb_pf;
			this.Address_amb_pf = address_amb_pf;
			this.AddressType = address_type;
			this.Text = text;

			this.UpdateFieldINFO();
		}
		[DispId(51)]
		public virtual void InitAsk()
		{
			this.UpdateFieldINFO();
		}
		#region IMessage Members
		[DispId(53)]
		public new virtual IMessage Clone()
		{
			SDAmbientInfo message = new SDAmbientInfo(this);
			return message;
		}

		[DispId(54)]
		public new virtual string ToString()
		{
			return "SDAmbientInfo";
		}
		#endregion

		#region Protected methods

		protected void UpdateFieldINFO()
		{
			if(this.FieldFT != (byte)Function.Ask)
			{
				base.FieldINFO = new byte[6];
				base.FieldINFO[0] = this.Id_amb_pf;
				base.FieldINFO[1] = (byte)((this.Address_amb_pf & 0xff00)>>8);
				base.FieldINFO[2] = (byte)((this.Address_amb_pf & 0xff));
				base.FieldINFO[3] = (byte)this.AddressType;
				base.FieldINFO[4] = (byte)((this.Text & 0xff00)>>8);
				base.FieldINFO[5] = (byte)((this.Text & 0xff));
			}
			else
			{
				byte[] tmp = new byte[2];
				tmp[1] = 0;
				// The ToUInt16 result is non-zero exactly when PD[0] is, whatever the byte order.
				// AskSDAmbientInfo's PD {0x01} therefore yields the one-byte INFO.
				tmp[0] = this.FieldPD[0];

				if(BitConverter.ToUInt16(tmp, 0)>0)
				{
					base.FieldINFO = new byte[1];
					base.FieldINFO[0] = this.Id_amb_pf;
				}
				else
					base.FieldINFO = null;
			}
			this.CalculateFCS();
		}

		#endregion
	}
}
