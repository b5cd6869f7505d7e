/*
 * Builds the Response variant of the soft textual message with function code 0x72. Its INFO holds
 * a big-endian index, a language index and a character length, followed by the raw text bytes.
 * Init packs those values into INFO, and the hiding FieldINFO setter unpacks them, including Text.
 * Clone(pd) pairs a copy of INFO with a PD supplied by the caller.
 */
using System;
using System.Runtime.InteropServices;

using Nit.Pelsario.ByteArrayEditor;
using Microsoft.Win32;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Summary description for sfResponseTextualMessage.
	/// </summary>

	[
		ClassInterface(ClassInterfaceType.AutoDual),
		Guid("87524E84-190D-4a5e-BB3C-EA13CD1DE6B7")
	]

	public class sfResponseTextualMessage : sfTextualMessage
	{
		public sfResponseTextualMessage()
		{
			this.FieldFT = (byte)Function.Response;
			this.FieldFC = new byte[1]{0x72};
		}
		/// <summary>
		/// Init sets FT and FC itself. The ushort index is cast to short, so 0xFFFF becomes -1 but
		/// still packs to the same two bytes.
		/// </summary>
		public sfResponseTextualMessage(ushort index, byte languageIndex, byte msgCharLength, byte[] text)
		{
			this.Init((short)index,languageIndex,msgCharLength,ref text);
		}

		[DispId(50)]
		public void Init(short index,byte languageIndex, byte msgCharLength, ref byte[] text)
		{
			long textLength = 0;
			if(text != null)
				textLength = text.Length;

			this.FieldFT = (byte)Function.Response;
			this.FieldFC = new byte[1] {0x72};

			// Index 0x0102, language 3, length 5 and text {0x10, 0x20} give INFO {0x01, 0x02,
			// 0x03, 0x05, 0x10, 0x20}. A null text yields only the four header bytes.
			byte[] fieldInfo = new byte[4+textLength];

			fieldInfo[0] = (byte)((index & 0xff00)>>8);
			fieldInfo[1] = (byte)(index & 0xff);
			fieldInfo[2] = languageIndex;
			fieldInfo[3] = msgCharLength;

			for(int i=0;i<textLength;i++)
			{
				fieldInfo[(4+i)] = text[i];
			}
			this.FieldINFO = fieldInfo;
			this.Index			= index;
			this.LanguageIndex	= languageIndex;
			this.MsgCharLength	= msgCharLength;
			// Text becomes the caller's own array, replacing the copy the setter made; with null
			// text, null replaces the setter's empty array.
			this.Text			= text;
		}
		[DispId(51)]
		public new byte[] FieldINFO 
		{
			get
			{
				return base.FieldINFO;
			}
			set
			{
				base.FieldINFO = value;
				if(value != null && value.Length >= 4)
				{
					byte[] tmp = new byte[2];

					tmp[1] = this.FieldINFO[0];
					tmp[0] = this.FieldINFO[1];
					this.Index = BitConverter.ToInt16(tmp,0);
					this.LanguageIndex	= this.FieldINFO[2];
					this.MsgCharLength	= this.FieldINFO[3];
					this.Text			= new byte[this.FieldINFO.Length-4];
					for(int i=4;i<this.FieldINFO.Length;i++)
					{
						this.Text[i-4]		= this.FieldINFO[i];
					}
				}
			}
		}

		[DispId(52)]
		public new string ToString()
		{
			return "sfResponseTextualMessage";
		}

		[DispId(53)]
		public bool IsValid (byte[] pd)
		{
			byte tmp = (byte)MessageType.SoftMessage;
 
			// pd must hold at least one byte.
			if(pd[0] == tmp)
				return true;
			else
				return false;
		}
		[DispId(54)]
		public new IMessage Clone(byte[] pd)
		{
			sfResponseTextualMessage message = new sfResponseTextualMessage();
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
