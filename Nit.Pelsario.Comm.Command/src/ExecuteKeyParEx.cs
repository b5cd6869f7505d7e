/*
 * Builds the Execute form of the KOUTPUT key-parameter message with a leading device byte, so INFO
 * is {Device, KO_Progr, KPar, KVal} and PD is 4. The FieldINFO override keeps the four properties
 * in step with the bytes. The constructors and Init write base.FieldINFO directly and set the
 * properties themselves. Clone copies PD and INFO and lets the override fill the properties again.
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
	///		MsgField[FT] = 125;
	///		MsgField[FC] = 141;
	///		MsgField[PD] = 04;
	///		MsgField[INFO] = {Device, KO_Progr, KPar, KVal}; 
	///	</code>
	/// </remarks>
	[Guid("8206133A-984E-47ba-B5CE-D86E5792B5E5")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ExecuteKeyParEx : KeyPar
	{
		#region Private_Data
		/// <summary>
		/// Stays 0 until Init, or an assignment of at least four bytes to FieldINFO, sets it.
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

				// A null or shorter array is still stored, but the four properties keep their
				// previous values; {5, 2, 7, 9} sets Device 5, KO_Progr 2, KPar 7 and KVal 9.
				if ((value!=null)&&(value.Length >= 4))
				{
					Device     = FieldINFO[0];
					KO_Progr   = FieldINFO[1];
					KPar       = FieldINFO[2];
					KVal       = FieldINFO[3];
				}
			}
		}
		#endregion
		#region Constructors
		public ExecuteKeyParEx()
		{
			FieldFT = MessageType.Execute; 
			FieldFC = new byte[]{ParsingFactory.KOUTPUT}; 
			FieldPD = new byte[]{0x04};
			// Written through base, so the parsing in the override is skipped for these four zero
			// bytes.
			base.FieldINFO = new byte[4];
		}

		public ExecuteKeyParEx(byte device, byte ko_Progr, byte kPar, byte kVal) : this()
		{
			Init(device, ko_Progr, kPar, kVal);
		}
		#endregion
		#region Public_Methods
		[DispId(52)]
		public void Init(byte device, byte ko_Progr, byte kPar, byte kVal)
		{
			FieldFT = MessageType.Execute; 
			FieldFC = new byte[]{ParsingFactory.KOUTPUT}; 
			FieldPD = new byte[]{0x04};
			// Bypasses the override because the four properties are assigned explicitly just
			// below.
			base.FieldINFO = new byte[]{device, ko_Progr, kPar, kVal};

			Device = device;
			KO_Progr = ko_Progr;
			KPar = kPar;
			KVal = kVal;
		}

		[DispId(53)]
		public new string ToString()
		{
			return "ExecuteKeyParEx";
		}
		
		[DispId(54)]
		public new IMessage Clone()
		{
			ExecuteKeyParEx kpEx = new ExecuteKeyParEx();
			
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

			// Assigned through the override, so the clone's Device and key properties are rebuilt
			// from the copied bytes.
			kpEx.FieldINFO = info;
			
			return kpEx;
		}
		#endregion
		#region Stubs
		#endregion
	}
}
