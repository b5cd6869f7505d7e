/*
 * Builds the main-page-selection request frame: frame type 0x7E, the two-byte function code 0xF0
 * 0x05 and one zero FieldPD byte, with no HomePage bytes.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	 [ClassInterface(ClassInterfaceType.AutoDual)]
	 [Guid("5727D940-F3AB-4b10-B908-95C99CC54B60")]
	public class AskMainPageSelection:MainPageSelection, IMessage, IParse
	{
		 public AskMainPageSelection()
		{
			FieldFT = 0x7E;
            FieldFC = new byte[2];
            FieldFC[0] = 0xF0;
            FieldFC[1] = 0x05;
            var f=new byte[1];
            FieldPD =f;		
		}

		 [DispId(60)]
		public new IMessage Clone()
		{
			// Nothing is copied from this instance; the result carries only what the constructor
			// sets.
			return new AskMainPageSelection();
		}
		 [DispId(61)]
		public new string ToString()
		{
			return  "AskMainPageSelection";
		}

	}
}
