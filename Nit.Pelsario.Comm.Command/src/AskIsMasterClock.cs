/*
 * Builds the Ask variant of the master-clock message with function type Ask, function code 0x77
 * and one zero PD byte, and sets no INFO at construction. Clone copies PD and INFO element by
 * element into a new instance. When the copied INFO is non-empty, IsMasterClock's INFO setter
 * restores IsMaster.
 */
using Nit.Pelsario.ByteArrayEditor;
using Microsoft.Win32;
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Summary description for AskIsMasterClock.
	/// </summary>
	[
		ClassInterface(ClassInterfaceType.AutoDual),
			Guid("83F38DE7-9A54-4cd2-97AC-C0B96DA3E49A")
	]
	public class AskIsMasterClock : IsMasterClock
	{
		public AskIsMasterClock()
		{
			this.FieldFT = (byte)Function.Ask;
			this.FieldFC = new byte[1]{0x77};
			this.FieldPD = new byte[1]{0x00};
		}
		#region IMessage Members

		[DispId(50)]
		public new string ToString()
		{
			return "AskIsMasterClock";
		}

		[DispId(51)]
		public new IMessage Clone()
		{
			AskIsMasterClock message = new AskIsMasterClock();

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
