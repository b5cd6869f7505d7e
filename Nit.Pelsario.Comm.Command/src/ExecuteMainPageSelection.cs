/*
 * Builds the main-page-selection execute frame, frame type 0x7D and function code 0xF0 0x05, which
 * carries HomePage as two big-endian FieldINFO bytes once Init runs.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	 [ClassInterface(ClassInterfaceType.AutoDual)]
	 [Guid("4D991B03-25A4-4879-A2FA-24AFFFC40CD8")]
	public class ExecuteMainPageSelection:MainPageSelection, IMessage, IParse
	{
		 public ExecuteMainPageSelection()
		{
			FieldFT = 0x7D;
            FieldFC = new byte[2];
            FieldFC[0] = 0xF0;
            FieldFC[1] = 0x05;
            var f=new byte[1];
            f[0]=0x02;
            FieldPD =f;
		}
		
		public ExecuteMainPageSelection(UInt16 home_page)
		{
			// The frame type must be set before Init, because UpdateFieldINFO encodes HomePage
			// only when FieldFT is not 0x7E.
			FieldFT = 0x7D;
            FieldFC = new byte[2];
            FieldFC[0] = 0xF0;
            FieldFC[1] = 0x05;
            var f=new byte[1];
            f[0]=0x02;
            FieldPD =f;
			Init(home_page);
		}
		
		private ExecuteMainPageSelection(MainPageSelection ms):base(ms){}

		 [DispId(60)]
		public new IMessage Clone()
		{
			// Rebuilding from HomePage re-encodes FieldINFO and re-runs CalculateFCS instead of
			// copying arrays.
			return new ExecuteMainPageSelection(HomePage);
		}
		 [DispId(61)]
		public new string ToString()
		{
			return  "ExecuteMainPageSelection";
		}

	}
}
