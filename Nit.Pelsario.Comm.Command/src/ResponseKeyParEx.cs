/*
 * Builds the Response form of the KOUTPUT key-parameter message with a device byte first, giving
 * INFO {Device, KO_Progr, KPar, KVal} and PD 4. Assigning FieldINFO parses those four bytes back
 * into the properties. The constructors and Init write base.FieldINFO and set the properties by
 * hand. Clone copies PD and INFO into new arrays and relies on the override to restore the
 * properties.
 */
using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.Comm;

namespace Nit.Pelsario.Comm.Command
{	/// <summary>
	/// <code>KeyPar</code>(Koutput) message with extended parameter data for ripetitor.
	/// </summary>
	///	<remarks>
	///	<code>
	///		MsgField[FT] = 127;
	///		MsgField[FC] = 141;
	///		MsgField[PD] = 04;
	///		MsgField[INFO] = {Device, KO_Progr, KPar, KVal}; 
	///	</code>
	/// </remarks>
	[Guid("00D17DC6-9BF4-467e-AD65-E6C66C3B3A6C")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ResponseKeyParEx : KeyPar
	{
		#region Private_Data
		/// <summary>
		/// Remains 0 until Init runs or FieldINFO receives four or more bytes.
		/// </summary>
		private byte device = 0;
		#endregion
		#region Public_Properties
		[DispId(50)]
		public byte Device
		{
			get
			{
				return device;
			}
			internal set
			{
				device = value;
			}
		}
		/// <summary>
		/// Get or set the Field Information.
		/// </summary>
		[DispId(51)]
		public override byte[] FieldINFO
		{ 
			get { return base.FieldINFO; }
			set
			{
				base.FieldINFO = value;

				// Arrays that are null or shorter than four bytes are kept, but the properties are
				// left unchanged; {1, 4, 6, 8} yields Device 1, KO_Progr 4, KPar 6 and KVal 8.
				if ((value!=null)&&(value.Length >= 4))
				{
					Device     = FieldINFO[0];
					KO_Progr = FieldINFO[1];
					KPar     = FieldINFO[2];
					KVal     = FieldINFO[3];
				}
			}
		}
		#endregion
		#region Constructors
		public ResponseKeyParEx()
		{
			FieldFT = MessageType.Response; 
			FieldFC = new byte[]{ParsingFactory.KOUTPUT}; 
			FieldPD = new byte[]{0x04};
			// Set through base, skipping the override, so no parsing happens for the zero
			// placeholder bytes.
			base.FieldINFO = new byte[4];
		}

		public ResponseKeyParEx(byte device, byte ko_Progr, byte kPar, byte kVal) : this()
		{
			Init(device, ko_Progr, kPar, kVal);
		}
		#endregion
		#region Public_Methods
		[DispId(52)]
		public void Init(byte device, byte ko_Progr, byte kPar, byte kVal)
		{
			FieldFT = MessageType.Response; 
			FieldFC = new byte[]{ParsingFactory.KOUTPUT}; 
			FieldPD = new byte[]{0x04};
			// Goes around the override since the following lines assign the same four values to
			// the properties directly.
			base.FieldINFO = new byte[]{device, ko_Progr, kPar, kVal};

			Device = device;
			KO_Progr = ko_Progr;
			KPar = kPar;
			KVal = kVal;
		}

		[DispId(53)]
		public new string ToString()
		{
			return "ResponseKeyParEx";
		}
		
		[DispId(54)]
		public new IMessage Clone()
		{
			ResponseKeyParEx kpEx = new ResponseKeyParEx();
			
			byte[] pd;
			if (FieldPD != null)
			{
				pd = new byte[FieldPD.Length];
				for(int i = 0; i < FieldPD.Length; i++)
					pd[i] = FieldPD[i];
			}
			else
				pd = null;

			kpEx.FieldPD = pd;

			byte[] info;
			if(this.FieldINFO != null)
			{
				info = new byte[FieldINFO.Length];
				for(int i = 0; i < FieldINFO.Length; i++)
					info[i] = FieldINFO[i];

			}
			else
				info = null;

			// The override parses the copied bytes, so the clone ends up with matching Device and
			// key values.
			kpEx.FieldINFO = info;
			
			return kpEx;
		}
		#endregion
		#region Stubs
		#endregion
	}
}
