/*
 * Builds the execute-ID frame, frame type 0x7D and function code 0x8F, whose four FieldINFO bytes
 * carry a 32-bit id most significant byte first; Init keeps the Id property equal to those bytes.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	 [ClassInterface(ClassInterfaceType.AutoDual)]
	 [Guid("6806E172-3BF8-4fbc-AC98-B78BD6AFD50A")]
	public class ExecuteID:ID, IMessage, IParse
	{
		 public ExecuteID()
		{
			FieldFT = 0x7D;
			FieldFC = new byte[]{0x8F};
			FieldPD = new byte[]{0x04};
			FieldINFO = new byte[4];
		}
		
		public ExecuteID(uint id):this()
		{
			// The uint is reinterpreted as int with all 32 bits kept, e.g. 0xFFFFFFFF becomes -1
			// and is encoded as FF FF FF FF.
			Init((int)id);
		}

		 [DispId(50)]
		public void Init(int id)
		{
			FieldFT = 0x7D;
			FieldFC = new byte[]{0x8F};
			FieldPD = new byte[]{0x04};
			// Big-endian order: id 0x12345678 gives bytes 12 34 56 78.
			byte[] f=new byte[4];
			f[0]=(byte)(id>>24);
			f[1]=(byte)(id>>16);
			f[2]=(byte)(id>>8);
			f[3]=(byte)(id);
			FieldINFO=f;
			Id=(uint)id;
		}
		 [DispId(51)]
		public new string ToString()
		{
			return  "ExecuteID";
		}

		 [DispId(52)]
		public new IMessage Clone()
		{
			ExecuteID rid=new ExecuteID();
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
