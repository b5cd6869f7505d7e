using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.Comm;

namespace Nit.Pelsario.Comm.Command
{	/// <summary>
	/// <code>AskObjectModel</code> message.
	/// </summary>
	///	<remarks>
	///	<code>
	///		MessageField[FT] = 126;
	///		MessageField[FC] = 128; // (Funzionalita controllate) 10000000
	///		MessageField[PD] = 00;
	/// </code>
	/// </remarks>
	
	[Guid("11605681-1177-4d47-A4AC-3DCDBD50546B")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class AskObjectModel : ObjectModel
	{
		#region Constructors
		public AskObjectModel()
		{
			FieldFT = MessageType.AskInformation;
			FieldFC = new byte[1]{ParsingFactory.OTHERS_INFO};
			FieldPD = new byte[]{0};
		}

		/// <summary>
		/// Returnes a string representation of the message.
		/// </summary>
		/// <returns>A string representing public data of the class.</returns>
		[DispId(50)]
		public new string ToString()
		{
			return "AskObjectModel";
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
			AskObjectModel aom = new AskObjectModel();
			
			byte[] pd;
			if (FieldPD != null)
			{
				pd = new byte[FieldPD.Length];
				for(int i = 0; i < FieldPD.Length; i++)
					pd[i] = FieldPD[i];
			}
			else
				pd = null;

			aom.FieldPD = pd;

			byte[] info;
			if(this.FieldINFO != null)
			{
				info = new byte[FieldINFO.Length];
				for(int i = 0; i < FieldINFO.Length; i++)
					info[i] = FieldINFO[i];

			}
			else
				info = null;

			aom.FieldINFO = info;
			
			return aom;
		}

		#endregion
		#region Stubs
		#endregion
	}
}
