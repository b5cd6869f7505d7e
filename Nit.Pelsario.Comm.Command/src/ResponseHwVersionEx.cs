/*
 * Builds the extended hardware-version response, frame type 0x7F and function code 0x82, whose
 * four FieldINFO bytes are device, version, release and build. It reuses the HwVersion properties
 * but shifts their byte offsets by one.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	 [ClassInterface(ClassInterfaceType.AutoDual)]
	 [Guid("D1A29455-538D-497d-80ED-A3B7F65EFBAB")]
	public class ResponseHwVersionEx:HwVersion, IMessage, IParse
	{
		 private byte device;
		
		 [DispId(50)]
		public byte Device
		{
			get
			{
				return device;
			}
			set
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
				// The HwVersion setter runs first and reads bytes 0..2 as Version, Release and
				// Build; the lines below must follow it to overwrite them from bytes 1..3, e.g. 05
				// 01 02 03 gives Device 5, Version 1, Release 2, Build 3.
				base.FieldINFO = value;
				if(value!=null && value.Length>=4)
				{
					Device=FieldINFO[0];
					Version=FieldINFO[1];
					Release=FieldINFO[2];
					Build=FieldINFO[3];
				}
			}
		}
		 public ResponseHwVersionEx()
		{
			FieldFT = 0x7F;
			FieldFC = new byte[]{0x82};
			FieldPD = new byte[]{0x04};
			base.FieldINFO = new byte[4];
		}
		
		public ResponseHwVersionEx(byte device,byte version,byte release,byte build)
		{
			// This constructor does not chain to the parameterless one; Init sets the whole header
			// itself.
			Init(device,version,release,build);
		}
		 [DispId(52)]
		public void Init(byte device,byte version, byte release, byte build)
		{
			FieldFT = 0x7F;
			FieldFC = new byte[]{0x82};
			FieldPD = new byte[]{0x04};
			byte[] f=new byte[4];
			f[0]=device;
			f[1]=version;
			f[2]=release;
			f[3]=build;
			// base.FieldINFO decodes with HwVersion offsets, so the explicit assignments below are
			// needed to give Version, Release and Build their values.
			base.FieldINFO=f;
			this.Device=device;
			this.Version=version;
			this.Release=release;
			this.Build=build;
		}
		 [DispId(53)]
		public new string ToString()
		{
			return  "ResponseHwVersionEx";
		}

		 [DispId(54)]
		public new IMessage Clone()
		{
			ResponseHwVersionEx rhv=new ResponseHwVersionEx();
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
