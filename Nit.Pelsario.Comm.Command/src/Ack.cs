using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.Comm;

namespace Nit.Pelsario.Comm.Command
{	
	/// <summary>
	/// <code>Ack</code> message.
	/// </summary>
	///	<remarks>
	///	<code>
	///		MessageField[FT] = 124
	///		MessageField[FC] = 01
	///		MessageField[PD] = 00
	///		MessageField[INFO] = {null}
	///		MessageField[FCS] = from FC to INFO
	/// </code>
	///	</remarks>
	[Guid("3A31E417-72E7-48dd-9300-816B75FBA0C4")]
	public class Ack : Message, IMessage, IParse
	{
		/// <summary>
		/// Returnes a string representation of the message.
		/// </summary>
		/// <returns>A string representing public data of the class.</returns>
		[DispId(40)]
		public new string ToString()
		{
			return "Ack";
		}
		/// <summary>
		/// Clone the message.
		/// </summary>
		/// <returns>
		/// A <see cref="Nit.Pelsario.Comm.IMessage"/> cloned.
		/// </returns>
		[DispId(41)]
		public new IMessage Clone()
		{
			Ack ack = new Ack();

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
		public Ack()
		{}
	}

}
