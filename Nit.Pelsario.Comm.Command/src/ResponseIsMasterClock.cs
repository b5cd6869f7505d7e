/*
 * Builds the Response variant of the master-clock message, which carries a one-byte IsMaster value
 * in INFO with function code 0x77 and PD {0x01}. The parameterless constructor leaves that byte 0.
 * The byte constructor runs the parameterless one and then Init, which rewrites the header and
 * INFO. Clone copies PD and INFO, and the INFO setter restores IsMaster.
 */
using Nit.Pelsario.ByteArrayEditor;
using Microsoft.Win32;
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Summary description for ResponseIsMasterClock.
	/// </summary>
	[
		ClassInterface(ClassInterfaceType.AutoDual),
			Guid("284DDD46-2944-46c3-B5AC-FCCF7E22E05A")
	]

	public class ResponseIsMasterClock : IsMasterClock
	{
		public ResponseIsMasterClock():base()
		{
			this.FieldFT = (byte)Function.Response;
			this.FieldFC = new byte[1]{0x77};
			this.FieldPD = new byte[1]{0x01};
			this.FieldINFO = new byte[1];
		}
		public ResponseIsMasterClock(byte isMaster):this()
		{
			this.Init(isMaster);
		}
		/// <summary>
		/// Init also resets FT, FC and PD, so calling it on an existing object restores the
		/// Response header as well as the value.
		/// </summary>
		[DispId(50)]
		public void Init(byte isMaster)
		{
			this.FieldFT = (byte)Function.Response;
			this.FieldFC = new byte[1]{0x77};
			this.FieldPD = new byte[1]{0x01};
			this.FieldINFO = new byte[1]{isMaster};
			this.IsMaster = isMaster;
		}
		#region IMessage Members

		[DispId(51)]
		public new string ToString()
		{
			return "ResponseIsMasterClock";
		}

		[DispId(52)]
		public new IMessage Clone()
		{
			ResponseIsMasterClock message = new ResponseIsMasterClock();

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
