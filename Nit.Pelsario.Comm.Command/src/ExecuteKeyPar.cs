/*
 * Builds the Execute form of the KOUTPUT key-parameter message, whose INFO holds three bytes:
 * KO_Progr, KPar and KVal. The parameterless constructor fixes the header and reserves three zero
 * INFO bytes. The three-byte constructor runs it first and then Init, which rewrites the header
 * and INFO and mirrors the bytes into the inherited properties.
 */
using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.Comm;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// <code>KeyPar</code>(Koutput) message.
	/// </summary>
	///	<remarks>
	///	<code>
	///		MessageField[FT] = 125
	///		MessageField[FC] = 141
	///		MessageField[PD] = 03
	///		MessageField[INFO] = {KO_Progr, KPar, KVal}
	/// </code>
	///	</remarks>
	[Guid("46AD994E-9DF0-48de-B6AD-0A999A681422")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ExecuteKeyPar : KeyPar
	{
		#region Constructors
		public ExecuteKeyPar()
		{
			FieldFT = MessageType.Execute; 
			FieldFC = new byte[]{ParsingFactory.KOUTPUT}; 
			FieldPD = new byte[]{0x03};
			FieldINFO = new byte[3];
		}

		public ExecuteKeyPar(byte ko_Progr, byte kPar, byte kVal) : this()
		{
			Init(ko_Progr, kPar, kVal);
		}
		#endregion
		#region Public_Methods
		[DispId(50)]
		public void Init(byte ko_Progr, byte kPar, byte kVal)
		{
			FieldFT = MessageType.Execute; 
			FieldFC = new byte[]{ParsingFactory.KOUTPUT}; 
			FieldPD = new byte[]{0x03};
			// INFO follows the argument order, so Init(2, 7, 9) gives INFO {2, 7, 9}.
			FieldINFO = new byte[]{ko_Progr, kPar, kVal};

			KO_Progr = ko_Progr;
			KPar = kPar;
			KVal = kVal;
		}

		[DispId(51)]
		public new string ToString()
		{
			return "ExecuteKeyPar";
		}
		
		[DispId(52)]
		public new IMessage Clone()
		{
			// FT and FC come from the constructor of the new instance, which sets the same values;
			// only PD and INFO are copied below, each into a new array, so the clone shares no
			// buffer with this message.
			ExecuteKeyPar kpEx = new ExecuteKeyPar();
			

			byte[] pd;
			if(FieldPD != null)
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

			kpEx.FieldINFO = info;
			
			return kpEx;
		}
		#endregion
		#region Stubs
		#endregion
	}
}
