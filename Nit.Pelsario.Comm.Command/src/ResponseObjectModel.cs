using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.Comm;

namespace Nit.Pelsario.Comm.Command
{	/// <summary>
	/// <code>ResponseObjectModel</code> message.
	/// </summary>
	///	<remarks>
	///	<code>
	///		MessageField[FT] = 127;
	///		MessageField[FC] = 128; //10000000
	///		MessageField[PD] = 03;
	///		MessageField[INFO]= {ObjMod: 2, Brand_Line: 1}; 
	/// </code>
	/// </remarks>
	[Guid("DCDCF30C-0D1E-47d1-87A7-78D510C0B74B")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ResponseObjectModel : ObjectModel
	{
		#region Constructors
		public ResponseObjectModel()
		{
			FieldFT = MessageType.Response;
			FieldFC = new byte[1]{ParsingFactory.OTHERS_INFO};
			FieldPD = new byte[]{3};
			FieldINFO = new byte[3];
		}

		public ResponseObjectModel(ushort modObj,byte brandLine):this()
		{	
			Init((short)modObj,brandLine);
		}
		#endregion
		#region Public_Properties
		#endregion
		#region Public_Methods
		[DispId(50)]
		public void Init(short modObj, byte brandLine)
		{
			FieldFC = new byte[1]{ParsingFactory.OTHERS_INFO};
			FieldPD = new byte[]{3};
			FieldINFO = new byte[3];

			FieldINFO[1] = (byte)(((ushort)modObj)>>8); 
			FieldINFO[0] = (byte)((ushort)modObj); 
			FieldINFO[2] = brandLine;			
			
			this.ModObj = modObj;
			this.BrandLine   = brandLine;
		}
		/// <summary>
		/// Returnes a string representation of the message.
		/// </summary>
		/// <returns>A string representing public data of the class.</returns>
		[DispId(51)]
		public new string ToString()
		{
			return "ResponseObjectModel";
		}
		/// <summary>
		/// Clone the message.
		/// </summary>
		/// <returns>
		/// The value of <see cref="Nit.Pelsario.Comm.IMessage"/> cloned.
		/// </returns>
		[DispId(52)]
		public new IMessage Clone()
		{
			ResponseObjectModel rom = new ResponseObjectModel();
			
			byte[] pd;
			if (FieldPD != null)
			{
				pd = new byte[FieldPD.Length];
				for(int i = 0; i < FieldPD.Length; i++)
					pd[i] = FieldPD[i];
			}
			else
				pd = null;

			rom.FieldPD = pd;

			byte[] info;
			if(this.FieldINFO != null)
			{
				info = new byte[FieldINFO.Length];
				for(int i = 0; i < FieldINFO.Length; i++)
					info[i] = FieldINFO[i];

			}
			else
				info = null;

			rom.FieldINFO = info;
			
			return rom;
		}
		#endregion
		#region Stubs
		#endregion
	}
}
