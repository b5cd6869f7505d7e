/*
 * Builds the textual-message request frame, frame type 0x7E with function code 0x72 and one zero
 * FieldPD byte, on top of the FieldINFO decoding inherited from TextualMessage.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	 [Guid("63047344-FF25-4526-B090-4485A42C484D")]
	 [ClassInterface(ClassInterfaceType.AutoDual)]
	public class AskTextualMessage:TextualMessage, IMessage, IParse
	{
		 public AskTextualMessage():base()
		{
			FieldFT = 0x7E;
			FieldFC = new byte[]{0x72};
			FieldPD = new byte[]{0x00};
		}

		 [DispId(50)]
		public new string ToString()
		{
			return "AskTextualMessage";
		}
		 [DispId(51)]
		public new IMessage Clone()
		{
			// FieldPD and FieldINFO are copied into new arrays; assigning FieldINFO goes through
			// the TextualMessage setter, so Index, LanguageIndex and MsgCharLength are decoded
			// again when four or more bytes are present.
			AskTextualMessage info=new AskTextualMessage();
			byte[] bytes=null;
			if(FieldPD!=null)
			{
				bytes=new byte[FieldPD.Length];
				for(int i=0;i<FieldPD.Length;++i)bytes[i]=FieldPD[i];
			}
			info.FieldPD=bytes;
			bytes=null;
			if(FieldINFO!=null)
			{
				bytes=new byte[FieldINFO.Length];
				for(int i=0;i<FieldINFO.Length;++i)bytes[i]=FieldINFO[i];
			}
			info.FieldINFO=bytes;
			return info;
		}
	}
}
