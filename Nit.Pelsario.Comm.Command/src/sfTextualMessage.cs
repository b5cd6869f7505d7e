/*
 * Base for soft textual messages: assigning INFO stores it and decodes three values. The index
 * comes from the first two bytes, the language index from the third and the character length from
 * the fourth. Text is not decoded here; sfResponseTextualMessage fills it. Clone(pd) builds a new
 * instance with the given PD and a copied INFO.
 */
using System;
using System.Runtime.InteropServices;

using Nit.Pelsario.ByteArrayEditor;
using Microsoft.Win32;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Summary description for sfTextualMessage.
	/// </summary>
	[
		Guid("D6CB324F-51A8-47b0-BB60-A39F216AE3B1")
	]

	public class sfTextualMessage : MessageSoft
	{
		[DispId(40)]
		public short Index
		{
			get { return index; }
			internal set { index = value; }
		}
		[DispId(41)]
		public byte LanguageIndex
		{
			get { return languageIndex; }
			internal set { languageIndex = value; }
		}
		[DispId(42)]
		public byte MsgCharLength
		{
			get { return msgCharLength; }
			internal set { msgCharLength = value; }
		}
		[DispId(43)]
		public byte[] Text
		{
			get { return text; }
			internal set { text = value; }
		}
		private short index;
		private byte languageIndex;
		private byte msgCharLength;
		private byte[] text;

		public sfTextualMessage()
		{
		}
		[DispId(44)]
		public override byte[] FieldINFO 
		{
			get
			{
				return base.FieldINFO;
			}
			set
			{
				base.FieldINFO = value;
				// INFO shorter than four bytes is stored but leaves the header fields unchanged.
				// On a little-endian host, {0x01, 0x02, ...} gives Index 258.
				if(value != null && value.Length >= 4)
				{
					byte[] tmp = new byte[2];

					tmp[1] = this.FieldINFO[0];
					tmp[0] = this.FieldINFO[1];
					this.index = BitConverter.ToInt16(tmp,0);
					this.LanguageIndex	= this.FieldINFO[2];
					this.MsgCharLength	= this.FieldINFO[3];
				}
			}
		}
		[DispId(45)]
		public new virtual string ToString()
		{
			return "sfTextualMessage";
		}

		[DispId(46)]
		public virtual IMessageSoft Clone(byte[] pd)
		{
			sfTextualMessage message = new sfTextualMessage();
			// The caller's pd is attached as it is, without being copied.
			message.FieldPD = pd;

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
