/*
 * Builds the Execute variant of the master-clock message, which carries a one-byte IsMaster value
 * in INFO and has PD {0x01}. The parameterless constructor leaves that byte 0. The byte
 * constructor runs the parameterless one first and then Init, which rewrites every field and
 * stores the value. Clone copies PD and INFO into a new instance, and its INFO setter restores
 * IsMaster.
 */
using Nit.Pelsario.ByteArrayEditor;
using Microsoft.Win32;
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Summary description for ExecuteIsMasterClock.
	/// </summary>
	[
		ClassInterface(ClassInterfaceType.AutoDual),
			Guid("FF96449A-AD54-4c3c-B6C3-F2ADA5E32E0B")
	]

	public class ExecuteIsMasterClock : IsMasterClock
	{
		public ExecuteIsMasterClock():base()
		{
			this.FieldFT = (byte)Function.Execute;
			this.FieldFC = new byte[1]{0x77};
			this.FieldPD = new byte[1]{0x01};
			this.FieldINFO = new byte[1];
		}
		public ExecuteIsMasterClock(byte isMaster):this()
		{
			this.Init(isMaster);
		}
		/// <summary>
		/// Init also resets FT, FC and PD, so calling it on a reused object restores the Execute
		/// header as well as the value.
		/// </summary>
		[DispId(50)]
		public void Init(byte isMaster)
		{
			this.FieldFT = (byte)Function.Execute;
			this.FieldFC = new byte[1]{0x77};
			this.FieldPD = new byte[1]{0x01};
			this.FieldINFO = new byte[1]{isMaster};
			this.IsMaster = isMaster;
		}
		#region IMessage Members

		[DispId(51)]
		public new string ToString()
		{
			return "ExecuteIsMasterClock";
		}

		[DispId(52)]
		public new IMessage Clone()
		{
			ExecuteIsMasterClock message = new ExecuteIsMasterClock();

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
