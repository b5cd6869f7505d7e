/*
 * Base for main-page-selection frames that keeps the public HomePage field in step with FieldINFO
 * both ways: the setter decodes two big-endian bytes and UpdateFieldINFO encodes them.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	 [Guid("DA9AC3A0-9569-4998-AA42-3B33469CEC7A")]
	public class MainPageSelection:Message, IMessage, IParse
	{
		 [DispId(40)]
		public UInt16 HomePage;
		
		 [DispId(49)]
		public new byte[] FieldINFO
		{
			get
			{
				return base.FieldINFO;
			}
			
			set
			{
				base.FieldINFO = value;
				// E.g. bytes 01 02 give HomePage 0x0102 (258); extra bytes are ignored, and
				// shorter arrays leave HomePage unchanged.
				if(value!=null &&value.Length>=2)
				    HomePage=BitConverter.ToUInt16(new byte[]{value[1],value[0]},0);
			}
		}
		
		public MainPageSelection(){}
		
		protected MainPageSelection(MainPageSelection ms)
		{
			// The arrays are shared with ms, not copied; FieldINFO goes through the setter above,
			// so HomePage is decoded again.
			FieldFT=ms.FieldFT;
			FieldFC=ms.FieldFC;
			FieldPD=ms.FieldPD;
			FieldINFO=ms.FieldINFO;
			FieldFCS=ms.FieldFCS;
		}
		
		 [DispId(50)]
		public void Init(UInt16 home_page)
		{
			this.HomePage=home_page;
			UpdateFieldINFO();
		}
		
		 [DispId(51)]
		public void InitAsk()
		{
			UpdateFieldINFO();
		}

		 [DispId(53)]
		public new IMessage Clone()
		{
			return new MainPageSelection(this);
		}
		 [DispId(54)]
		public new string ToString()
		{
			return "MainPageSelection";
		}

		protected void UpdateFieldINFO()
		{
			// Request frames (type 0x7E) carry no FieldINFO; CalculateFCS runs last so it works on
			// the final bytes.
			if(FieldFT==0x7E)
				 base.FieldINFO=null;
            else
            {
				base.FieldINFO = new byte[2];
				base.FieldINFO[0] =(byte)(HomePage>>8);
				base.FieldINFO[1] =(byte)HomePage;
			}
			CalculateFCS();
		}
		
	}
}
