/*
 * Builds the Response variant of the ambient-info message with function code 0xf0 0x01 and PD
 * {0x05, 0x00, 0x06}. The four-value constructor sets that header and calls Init, which packs the
 * values into a six-byte INFO.
 */
using Nit.Pelsario.ByteArrayEditor;
using Microsoft.Win32;
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[
		ClassInterface(ClassInterfaceType.AutoDual),
			Guid("0113B32E-FBE1-4604-99A0-CEF9B3A4C43A")
	]

	public class ResponseSDAmbientInfo : SDAmbientInfo 
	{
		public ResponseSDAmbientInfo()
		{
			this.FieldFT = (byte)Function.Response;
			this.FieldFC = new byte[2]{0xf0,0x1};
			this.FieldPD = new byte[3]{0x5,0x0,0x6};
		}
		public ResponseSDAmbientInfo(byte id_amb_pf, ushort address_amb_pf, AddressTypeEnum address_type, ushort text)
		{
			this.FieldFT = (byte)Function.Response;
			this.FieldFC = new byte[2]{0xf0,0x1};
			this.FieldPD = new byte[3]{0x5,0x0,0x6};
			
			this.Init(id_amb_pf,address_amb_pf,address_type,text);
		}
		private ResponseSDAmbientInfo(SDAmbientInfo ai) : base(ai)
		{
			
		}
		#region IMessage Members

		/// <summary>
		/// The clone is rebuilt from the parsed field values, so its INFO is always the six-byte
		/// packed form.
		/// </summary>
		[DispId(60)]
		public new IMessage Clone()
		{
			IMessage message = new ResponseSDAmbientInfo(this.Id_amb_pf,this.Address_amb_pf,this.AddressType,this.Text);
			return message;
		}

		[DispId(61)]
		public new string ToString()
		{
			return "ResponseSDAmbientInfo";
		}
		#endregion	
	}
}
