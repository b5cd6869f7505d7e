/*
 * Builds the Execute Nack variant that carries a one-byte error code in INFO, with function code 0
 * and PD {0x01}. The constructors set the Execute function type and a zero INFO byte. Init then
 * writes the code into INFO and ErrorCode but leaves FT as it is.
 */
using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.ByteArrayEditor;

namespace Nit.Pelsario.Comm.Command
{
	[
		ClassInterface(ClassInterfaceType.AutoDual),
		Guid("318E6C18-BADD-49f4-ADAE-390A8F34E284")
	]
	/// <summary>
	/// Summary description for ExecuteNackEx.
	/// </summary>
	public class ExecuteNackEx : Nack, IMessage, IParse
	{
		#region Constructors

		public ExecuteNackEx()
		{
			this.FieldFT = (byte)Function.Execute;
			this.FieldFC = new byte[1]{0};
			this.FieldPD = new byte[1]{1};
			this.FieldINFO = new byte[1];
		}
		public ExecuteNackEx(byte errorCode):this()
		{
			this.Init(errorCode);
		}
		#endregion
		[DispId(50)]
		public void Init(byte errorCode)
		{
			this.FieldFC = new byte[1]{0};
			this.FieldPD = new byte[1]{1};
			this.FieldINFO = new byte[1]{errorCode};
			this.ErrorCode = errorCode;
		}
		#region IMessage Members

		[DispId(51)]
		public new string ToString()
		{
			return "ExecuteNackEx";
		}

		[DispId(52)]
		public new IMessage Clone()
		{
			ExecuteNackEx message = new ExecuteNackEx();
			// Copying ErrorCode directly matters when this INFO is null or empty, because the INFO
			// assignment below then leaves ErrorCode alone. A non-empty INFO overwrites it with
			// its first byte.
			message.ErrorCode = this.ErrorCode;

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
