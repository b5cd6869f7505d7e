/*
 * Base for textual-message frames: assigning FieldINFO stores the bytes and, when four or more are
 * present, decodes a big-endian signed Index from bytes 0-1, LanguageIndex from byte 2 and
 * MsgCharLength from byte 3. Text can only be set internally, and this setter does not fill it.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	 [Guid("A3411D3E-2F6F-4111-AF5F-7CD7C96C3065")]
	public class TextualMessage:Message, IMessage, IParse
	{
		 private short index;
		 private byte language_index;
		 private byte msg_char_length;
		 private byte[] text;

		 [DispId(40)]
		public short Index
		{
			get
			{
				return index;
			}
			 internal  set
			{
				index=value;
			}
		}
		 [DispId(41)]
		public byte LanguageIndex
		{
			get
			{
				return language_index;
			}
			 internal  set
			{
				language_index=value;
			}
		}
		 [DispId(42)]
		public byte MsgCharLength
		{
			get
			{
				return msg_char_length;
			}
			 internal  set
			{
				msg_char_length=value;
			}
		}
		 [DispId(43)]
		public byte[] Text
		{
			get
			{
				return text;
			}
			 internal  set
			{
				text=value;
			}
		}
		 [DispId(44)]
		public new byte[] FieldINFO
		{
			get
			{
				return base.FieldINFO;
			}
			
			set
			{
				base.FieldINFO = value;
				if(value!=null && value.Length>=4)
				{
					// The bytes are swapped for BitConverter on a little-endian host, e.g. 00 05
					// 01 10 gives Index 5, LanguageIndex 1, MsgCharLength 16, while FF FE gives
					// Index -2.
					Index=BitConverter.ToInt16(new byte[]{FieldINFO[1],FieldINFO[0]},0);
					LanguageIndex=FieldINFO[2];
					MsgCharLength=FieldINFO[3];
				}
			}
		}
		
		 [DispId(45)]
		public new string ToString()
		{
			return "TextualMessage";
		}

		 [DispId(46)]
		public new IMessage Clone()
		{
			// Only FieldPD and FieldINFO are copied, each into a new array; Text is not carried
			// over.
			TextualMessage info=new TextualMessage();
			byte[] fpd=null;
			if(FieldPD!=null)
			{
				fpd=new byte[FieldPD.Length];
				for(int i=0;i<FieldPD.Length;++i)fpd[i]=FieldPD[i];
			}
			info.FieldPD=fpd;
			byte[] finfo=null;
			if(FieldINFO!=null)
			{
				finfo=new byte[FieldINFO.Length];
				for(int i=0;i<FieldINFO.Length;++i)finfo[i]=FieldINFO[i];
			}
			info.FieldINFO=finfo;
			return info;
		}
		
		 public TextualMessage()
		{
		}
	}
}
