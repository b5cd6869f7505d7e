/*
 * Base for negative acknowledgements: assigning INFO stores it and takes ErrorCode from its first
 * byte. Clone copies PD and INFO element by element, so the copy's ErrorCode comes back through
 * that setter.
 */
using System;
using System.Runtime.InteropServices;

using Microsoft.Win32;

using Nit.Pelsario.ByteArrayEditor;

namespace Nit.Pelsario.Comm.Command
{
	[
		Guid("772AE1AB-525D-424e-8C61-1BF605394FEE")
	]
	public class Nack : Message
	{
		[DispId(40)]
		public byte ErrorCode
		{
			get { return errorCode; }
			internal set { errorCode = value; }
		}
		private byte errorCode;
		public Nack()
		{
		}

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
				// A null or empty INFO keeps the earlier ErrorCode, so a fresh Nack with no INFO
				// reports 0.
				if(value != null && value.Length > 0)
					this.ErrorCode = this.FieldINFO[0];
			}
		}
		[DispId(42)]
		public new virtual string ToString()
		{
			return "Nack";
		}
		[DispId(43)]
		public new IMessage Clone()
		{
			// FT and FC are not carried over to the copy.
			Nack message = new Nack();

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
	}
}
