using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.Comm;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// <code>Ack</code> message for ripetitor with parameter information.
	/// </summary>
	///	<remarks>
	///	<code>
	///		MessageField[FT] = 125
	///		MessageField[FC] = 01
	///		MessageField[PD] = 01
	///		MessageField[INFO] = {parameter data} = {0x01}
	///		MessageField[FCS] = 0x00
	/// </code>
	///	</remarks>
	[Guid("465452E9-5B45-4690-A64F-65203B888870")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ExecuteAckCont : Ack, IMessage, IParse
	{
		#region Constructors
		public ExecuteAckCont():base()
		{
			FieldFT = MessageType.Execute;
			FieldFC = new byte[1];
			FieldFC[0] = ParsingFactory.ACK_CKS;
			FieldPD    = new byte[1];
			FieldPD[0] = 0x01;	// 1 parameter described in FieldINFO

			FieldINFO    = new byte[1];
			FieldINFO[0] = 0x01;
		}
		#endregion
		#region Public_Methods
		/// <summary>
		/// Returnes a string representation of the message.
		/// </summary>
		/// <returns>A string representing public data of the class.</returns>
		[DispId(50)]
		public new string ToString()
		{
			return "ExecuteAckCont";
		}
		/// <summary>
		/// Clone the message.
		/// </summary>
		/// <returns>
		/// A <see cref="IMessage"/> cloned.
		/// </returns>
		[DispId(51)]
		public new IMessage Clone()
		{
			ExecuteAckCont ack = new ExecuteAckCont();

			byte[] pd;
			if (FieldPD != null)
			{
				pd = new byte[FieldPD.Length];
				for(int i = 0; i < FieldPD.Length; i++)
					pd[i] = FieldPD[i];
			}
			else
				pd = null;

			ack.FieldPD = pd;

			byte[] info;
			if(this.FieldINFO != null)
			{
				info = new byte[FieldINFO.Length];
				for(int i = 0; i < FieldINFO.Length; i++)
					info[i] = FieldINFO[i];
			}
			else
				info = null;

			ack.FieldINFO = info;
			
			return ack;
		}
		#endregion
		#region Stubs
		#endregion
	}
}
