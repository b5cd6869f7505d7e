/*
 * Builds the Ask variant of the ambient-info message with function code 0xf0 0x01 and PD {0x01}.
 * InitAsk then sets INFO to the single byte Id_amb_pf, which is 0 at this point.
 */
using Nit.Pelsario.ByteArrayEditor;
using Microsoft.Win32;
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[
		ClassInterface(ClassInterfaceType.AutoDual),
		Guid("5B9C7517-EB6E-46d2-A8D4-8C61F6FAD3DE")
	]

	public class AskSDAmbientInfo : SDAmbientInfo 
	{
		public AskSDAmbientInfo()
		{
			this.FieldFT = (byte)Function.Ask;
			this.FieldFC = new byte[2]{0xf0,0x1};
			this.FieldPD = new byte[1]{0x1};

			this.InitAsk();
		}

		#region IMessage Members

		/// <summary>
		/// Nothing is copied over: a fresh instance is returned.
		/// </summary>
		[DispId(60)]
		public new IMessage Clone()
		{
			IMessage message = new AskSDAmbientInfo();
			return message;
		}

		[DispId(61)]
		public new string ToString()
		{
			return "AskSDAmbientInfo";
		}
		#endregion	
	}
}
