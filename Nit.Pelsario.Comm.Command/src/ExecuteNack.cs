/*
 * Builds the Execute variant of the Nack message with function code 0 and PD {0}, and leaves INFO
 * unset so ErrorCode starts at 0. Clone creates a new ExecuteNack and copies PD and INFO element
 * by element. Nack's INFO setter then takes ErrorCode from the first copied byte, and it keeps 0
 * when INFO is null or empty.
 */
using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.ByteArrayEditor;

namespace Nit.Pelsario.Comm.Command
{
	[
		ClassInterface(ClassInterfaceType.AutoDual),
		Guid("09C7C88B-02F5-4141-BB05-F9BB0FC3220E")
	]
	/// <summary>
	/// Summary description for ExecuteNack.
	/// </summary>
	public class ExecuteNack : Nack, IMessage, IParse
	{
		public ExecuteNack()
		{
			this.FieldFT = (byte)Function.Execute;
			this.FieldFC = new byte[1]{0};
			this.FieldPD = new byte[1]{0};
		}
		#region IMessage Members

		[DispId(51)]
		public new string ToString()
		{
			return "ExecuteNack";
		}

		[DispId(52)]
		public new IMessage Clone()
		{
			ExecuteNack message = new ExecuteNack();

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
