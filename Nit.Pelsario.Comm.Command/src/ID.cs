/*
 * Base for ID messages: keeps a 32-bit Id decoded from the first four INFO bytes whenever INFO is
 * assigned. Clone deep-copies PD and INFO into a new ID, so the same setter re-derives the copy's
 * Id.
 */
using Nit.Pelsario.ByteArrayEditor;
using Microsoft.Win32;
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[
			Guid("D141C34A-868F-471b-ABFF-3DEE809D8791")
	]
	/// <summary>
	/// Summary description for ID.
	/// </summary>
	public class ID : Message
	{
		public ID()
		{

		}
		[DispId(40)]
		public uint Id
		{
			get { return id; }
			internal set { id = value; }
		}
		private uint id;

		#region IMessage Members
		[DispId(41)]
		public override byte[] FieldINFO 
		{
			get
			{
				return base.FieldINFO;
			}
			set
			{
				base.FieldINFO = value;
				// INFO that is null or shorter than four bytes is stored but leaves Id unchanged.
				// The bytes are read big-endian: reversing them on a little-endian host turns
				// {0x00, 0x00, 0x01, 0x02} into 258.
				if(value != null && value.Length >= 4)
				{
					byte[] tmp = new byte[4];

					tmp[0] = this.FieldINFO[0];
					tmp[1] = this.FieldINFO[1];
					tmp[2] = this.FieldINFO[2];
					tmp[3] = this.FieldINFO[3];
					if(BitConverter.IsLittleEndian)
						Array.Reverse(tmp);

					this.Id = BitConverter.ToUInt32(tmp,0);
				}
			}
		}
		[DispId(42)]
		public new virtual string ToString()
		{
			return "ID";
		}
		[DispId(43)]
		public new IMessage Clone()
		{
			ID message = new ID();

			byte[] fieldPD = null;
			if(this.FieldPD != null)
			{
				fieldPD = new byte[this.FieldPD.Length];
				for(int i=0;i<this.FieldPD.Length;i++)
					fieldPD[i] = this.FieldPD[i];
			}
			message.FieldPD = fieldPD;

			byte[] fieldInfo = null;
			if(this.FieldINFO != null)
			{
				fieldInfo = new byte[this.FieldINFO.Length];
				for(int i=0;i<this.FieldINFO.Length;i++)
					fieldInfo[i] = this.FieldINFO[i];
			}
			message.FieldINFO = fieldInfo;
			return message;
		}
		#endregion
	}
}
