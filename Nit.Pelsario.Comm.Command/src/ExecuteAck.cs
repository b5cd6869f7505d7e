using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.Comm;

namespace Nit.Pelsario.Comm.Command
{	
	/// <summary>
	/// <code>Ack</code> message for ripetitor.
	/// </summary>
	///	<remarks>
	///	<code>
	///		MessageField[FT] = 125
	///		MessageField[FC] = 01
	///		MessageField[PD] = 00
	///		MessageField[INFO] = {null}
	///		MessageField[FCS] = 0x00
	/// </code>
	///	</remarks>
	[Guid("0BCEF91E-C79E-4778-9208-07DABEEF0A5D")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ExecuteAck : Ack, IMessage, IParse
	{
		#region Constructors
		public ExecuteAck():base()
		{
			FieldFT = MessageType.Execute;
			FieldFC = new byte[1];
			FieldFC[0] = ParsingFactory.ACK_CKS;
			FieldPD    = new byte[1];
			FieldPD[0] = 0x00;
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
			return "ExecuteAck";
		}
		/// <summary>
		/// Clone the message.
		/// </summary>
		/// <returns>
		/// The value of <see cref="Nit.Pelsario.Comm.IMessage"/> cloned.
		/// </returns>
		[DispId(51)]
		public new IMessage Clone()
		{
			ExecuteAck ack = new ExecuteAck();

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
