/*
 * Builds the extended ID response frame, frame type 0x7F and function code 0x8F with three FieldPD
 * bytes, whose five FieldINFO bytes are a device byte and a big-endian 32-bit id. Writing
 * FieldINFO decodes Device and Id; Init encodes them.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	 [ClassInterface(ClassInterfaceType.AutoDual)]
	 [Guid("0B6C0FCD-5BFD-42f2-B4FB-E81FACEDB11B")]
	public class ResponseIDEx:ID, IMessage, IParse
	{
		 private byte device;
		
		 [DispId(50)]
		public byte Device
		{
			get
			{
				return device;
			}
			 internal  set
			{
				device=value;
			}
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
				if(value!=null && value.Length>=5)
				{
					Device=FieldINFO[0];
					// Bytes 1..4 are reversed so BitConverter on a little-endian host yields the
					// big-endian id: 07 00 00 01 00 gives Device 7 and Id 256. Arrays under five
					// bytes leave Device and Id unchanged.
					byte[] b=new byte[4];
					b[0]=FieldINFO[4];
					b[1]=FieldINFO[3];
					b[2]=FieldINFO[2];
					b[3]=FieldINFO[1];
					Id =BitConverter.ToUInt32(b,0);
				}
			}
		}
		 public ResponseIDEx()
		{
			FieldFT = 0x7F;
			FieldFC = new byte[]{0x8F};
			FieldPD = new byte[]{0x05,0x00,0x05};
			base.FieldINFO = new byte[5];
		}
		
		public ResponseIDEx(byte device, uint id):this()
		{
			Init(device,(int)id);
		}

		 [DispId(52)]
		public void Init(byte device,int id)
		{
			FieldFT = 0x7F;
			FieldFC = new byte[]{0x8F};
			FieldPD = new byte[]{0x05, 0x00, 0x05};
			byte[] f=new byte[5];
			f[0]=device;
			f[1]=(byte)(id>>24);
			f[2]=(byte)(id>>16);
			f[3]=(byte)(id>>8);
			f[4]=(byte)(id);
			// Writing base.FieldINFO bypasses the decoding setter above, so Device and Id are set
			// explicitly afterwards.
			base.FieldINFO=f;
			this.Device=device;
			Id=(uint)id;
		}
		 [DispId(53)]
		public new string ToString()
		{
			return  "ResponseIDEx";
		}

		 [DispId(54)]
		public new IMessage Clone()
		{
			ResponseIDEx rid=new ResponseIDEx();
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
