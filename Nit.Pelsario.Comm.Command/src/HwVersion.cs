/*
 * Base for hardware-version frames: assigning FieldINFO stores the bytes and, when at least three
 * are present, splits them into Version, Release and Build in that order. Subclasses set the frame
 * header and rely on this setter to keep the three properties in step with the raw bytes.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	 [Guid("578B222E-4363-428e-BE2F-3A7925CEED9B")]
	public class HwVersion:Message, IMessage, IParse
	{
		 private byte version;
		 private byte release;
		 private byte build;

		 [DispId(40)]
		public byte Version
		{
			get
			{
				return version;
			}
			 internal  set
			{
				version=value;
			}
		}
		 [DispId(41)]
		public byte Release
		{
			get
			{
				return release;
			}
			 internal  set
			{
				release=value;
			}
		}
		 [DispId(42)]
		public byte Build
		{
			get
			{
				return build;
			}
			 internal  set
			{
				build=value;
			}
		}
		
		 [DispId(43)]
		public new byte[] FieldINFO
		{
			get
			{
				return base.FieldINFO;
			}
			
			set
			{
				base.FieldINFO = value;
				// Null or shorter arrays are still stored, but the three properties keep their
				// previous values.
				if(value!=null && value.Length>=3)
				{
					Version=FieldINFO[0];
					Release=FieldINFO[1];
					Build=FieldINFO[2];
				}
			}
		}
		 [DispId(44)]
		public new string ToString()
		{
			return  "HwVersion";
		}
		
		 [DispId(45)]
		public new IMessage Clone()
		{
			// The copies go into new arrays, so the clone shares no buffers with this instance,
			// and its FieldINFO setter decodes the version bytes again.
			HwVersion hv=new HwVersion();
			byte[] fpd=null;
			if(FieldPD!=null)
			{
				fpd=new byte[FieldPD.Length];
				for(int i=0;i<FieldPD.Length;++i)fpd[i]=FieldPD[i];
			}
			hv.FieldPD=fpd;
			byte[] finfo=null;
			if(FieldINFO!=null)
			{
				finfo=new byte[FieldINFO.Length];
				for(int i=0;i<FieldINFO.Length;++i)finfo[i]=FieldINFO[i];
			}
			hv.FieldINFO=finfo;
			return hv;
		}

		 public HwVersion()
		{
		}
	}
}
