/*
 * Base for master-clock messages: every INFO assignment stores the bytes and copies the first one
 * into IsMaster. Subclasses set the header fields and write INFO, and Clone relies on this setter
 * to restore IsMaster in the copy.
 */
using Nit.Pelsario.ByteArrayEditor;
using Microsoft.Win32;
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[
			Guid("9047521B-3D01-44c5-8687-F2B6044643A2")
	]
	/// <summary>
	/// Summary description for IsMasterClock.
	/// </summary>
	public class IsMasterClock : Message
	{
		public IsMasterClock()
		{
		}
		[DispId(40)]
		public byte IsMaster
		{
			get { return isMaster; }
			internal set{ isMaster = value;}
		}
		private byte isMaster;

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
				// A null or empty INFO is stored but leaves the previous IsMaster value in place.
				if(value != null && value.Length > 0)
				{
					this.IsMaster = this.FieldINFO[0];
				}
			}
		}
		[DispId(42)]
		public new virtual string ToString()
		{
			return "IsMasterClock";
		}
		[DispId(43)]
		public new IMessage Clone()
		{
			// Only PD and INFO are copied; FT and FC are not.
			IsMasterClock message = new IsMasterClock();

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
