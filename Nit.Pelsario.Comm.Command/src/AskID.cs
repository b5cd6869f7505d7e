/*
 * Builds the Ask variant of the ID message with a fixed function type, function code 0x8f and one
 * zero PD byte. Clone makes an independent copy, and ID's setter re-derives the copy's Id from the
 * copied INFO bytes.
 */
using Nit.Pelsario.ByteArrayEditor;
using Microsoft.Win32;
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[
		ClassInterface(ClassInterfaceType.AutoDual),
			Guid("E377FF4B-4614-43d3-A60F-11859B0592E5")
	]
	/// <summary>
	/// Summary description for AskID.
	/// </summary>
	public class AskID : ID
	{

		public AskID()
		{
			this.FieldFT = (byte)Function.Ask;
			this.FieldFC = new byte[1]{0x8f};
			this.FieldPD = new byte[1]{0x00};
		}

		#region IMessage Members

		[DispId(50)]
		public new string ToString()
		{
			return "AskID";
		}

		/// <summary>
		/// FT and FC are not copied because the AskID constructor already sets them to the same
		/// fixed values.
		/// </summary>
		[DispId(51)]
		public new IMessage Clone()
		{
			AskID message = new AskID();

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
