/*
 * Builds the main-page-selection response frame, frame type 0x7F and function code 0xF0 0x05,
 * which carries HomePage as two big-endian FieldINFO bytes after Init.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	 [Guid("C46C1E90-3300-40e8-9E27-F8B2838BC503")]
	 [ClassInterface(ClassInterfaceType.AutoDual)]
	public class ResponseMainPageSelection:MainPageSelection, IMessage, IParse
	{
		 public ResponseMainPageSelection()
		{
			FieldFT = 0x7F;
            FieldFC = new byte[2];
            FieldFC[0] = 0xF0;
            FieldFC[1] = 0x05;
            var f=new byte[1];
            f[0]=0x02;
            FieldPD =f;
		}
		
		public ResponseMainPageSelection(UInt16 home_page)
		{
			// FieldFT has to be 0x7F before Init, since UpdateFieldINFO leaves FieldINFO null for
			// type 0x7E.
			FieldFT = 0x7F;
            FieldFC = new byte[2];
            FieldFC[0] = 0xF0;
            FieldFC[1] = 0x05;
            var f=new byte[1];
            f[0]=0x02;
            FieldPD =f;
			Init(home_page);
		}
		
		private ResponseMainPageSelection(MainPageSelection ms):base(ms){}

		 [DispId(60)]
		public new IMessage Clone()
		{
			// Rebuilding from HomePage re-encodes FieldINFO and re-runs CalculateFCS instead of
			// copying the arrays.
			return new ResponseMainPageSelection(HomePage);
		}
		
		 [DispId(61)]
		public new string ToString()
		{
			return  "ResponseMainPageSelection";
		}

	}
}
