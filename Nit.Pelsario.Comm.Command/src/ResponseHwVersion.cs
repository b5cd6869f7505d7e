/*
 * Builds the hardware-version response frame, frame type 0x7F and function code 0x82, with FieldPD
 * 0x03 matching its three FieldINFO bytes of version, release and build.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	 [Guid("A8C516A9-1738-4e3d-8D88-8A38393133B8")]
	 [ClassInterface(ClassInterfaceType.AutoDual)]
	public class ResponseHwVersion:HwVersion, IMessage, IParse
	{
		 public ResponseHwVersion()
		{
			FieldFT = 0x7F;
			FieldFC = new byte[]{0x82};
			FieldPD = new byte[]{0x03};
			// Goes through the HwVersion setter, so Version, Release and Build start at zero.
			FieldINFO = new byte[]{0x00, 0x00, 0x00};
		}
		
		public ResponseHwVersion(byte version,byte release,byte build):this()
		{
			Init(version,release,build);
		}
		 [DispId(50)]
		public void Init(byte version, byte release, byte build)
		{
			FieldFT = 0x7F;
			FieldFC = new byte[]{0x82};
			FieldPD = new byte[]{0x03};
			byte[] f=new byte[3];
			f[0]=version;
			f[1]=release;
			f[2]=build;
			// The setter already decodes these three values; the assignments below repeat them
			// from the same bytes.
			FieldINFO=f;
			this.Version=version;
			this.Release=release;
			this.Build=build;
		}
		 [DispId(51)]
		public new string ToString()
		{
			return  "ResponseHwVersion";
		}

		 [DispId(52)]
		public new IMessage Clone()
		{
			// Assigning FieldINFO on the copy decodes Version, Release and Build again from the
			// copied bytes.
			ResponseHwVersion rhv=new ResponseHwVersion();
			byte[] fpd=null;
			if(FieldPD!=null)
			{
				fpd=new byte[FieldPD.Length];
				for(int i=0;i<FieldPD.Length;++i)fpd[i]=FieldPD[i];
			}
			rhv.FieldPD=fpd;
			byte[] finfo=null;
			if(FieldINFO!=null)
			{
				finfo=new byte[FieldINFO.Length];
				for(int i=0;i<FieldINFO.Length;++i)finfo[i]=FieldINFO[i];
			}
			rhv.FieldINFO=finfo;
			return rhv;
		}

	}
}
