/*
 * Builds the hardware-version request frame: frame type 0x7E, function code 0x82 and a single zero
 * FieldPD byte, with no FieldINFO, exposed to COM through a dual class interface.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	 [Guid("C0100B1C-EED3-44fb-BC07-CDAD13651F1B")]
	 [ClassInterface(ClassInterfaceType.AutoDual)]
	public class AskHwVersion:HwVersion, IMessage, IParse
	{
		 public AskHwVersion()
		{
			FieldFT = 0x7E;
			FieldFC = new byte[]{0x82};
			FieldPD = new byte[]{0x00};
		}

		 [DispId(50)]
		public new string ToString()
		{
			return  "AskHwVersion";
		}
		
		 [DispId(51)]
		public new IMessage Clone()
		{
			// Only FieldPD and FieldINFO are copied, into new arrays; frame type and function code
			// come from the new instance's constructor.
			AskHwVersion rid=new AskHwVersion();
			byte[] fpd=null;
			if(FieldPD!=null)
			{
				fpd=new byte[FieldPD.Length];
				for(int i=0;i<FieldPD.Length;++i)fpd[i]=FieldPD[i];
			}
			rid.FieldPD=fpd;
			byte[] finfo=null;
			if(FieldINFO!=null)
			{
				finfo=new byte[FieldINFO.Length];
				for(int i=0;i<FieldINFO.Length;++i)finfo[i]=FieldINFO[i];
			}
			rid.FieldINFO=finfo;
			return rid;
		}
		
	}
}
