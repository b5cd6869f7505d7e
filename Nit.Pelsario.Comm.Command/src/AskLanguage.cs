namespace Nit.Pelsario.Comm.Command
{
	using System;
	using System.Runtime.InteropServices;

	/// <summary>
	/// message from supervisor to comm to ask the selected language
	/// whitin the available (define) on plant setup phase
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual), Guid("1FAD2C25-87A0-4178-AB7A-A9CE32C9FA32")]
	public class	AskLanguage	: Language, IMessage
	{
		/// <summary>
		/// default constructor
		/// </summary>
		public AskLanguage() : base()
		{
			FieldFT	= 126;
			FieldFC	= new byte[]{0x61};
			FieldPD	= new byte[]{0};
		}			

		
		#region IMessage override methods
		/// <summary>
		/// see base class
		/// </summary>
		[DispId(50)]
		new public string ToString()
		{
			return "AskLanguage";
		}

		/// <summary>
		/// See base class
		/// </summary>
		[DispId(51)]
		new public IMessage Clone()
		{
			AskLanguage		msg;
			
			msg 		= new AskLanguage();

			// deep copy
			byte[]	data;
		
			data = null;
			
			if( FieldPD != null)
			{
				data = new byte[FieldPD.Length];
				
				for( int j=0; j<FieldPD.Length; j++)
				{
					data[j] = FieldPD[j];
				}
			}

			msg.FieldPD	= data;
			
			data = null;
			
			if( FieldINFO != null)
			{
				data = new byte[FieldINFO.Length];
				
				for( int j=0; j<FieldINFO.Length; j++)
				{
					data[j] = FieldINFO[j];
				}
			}

			msg.FieldINFO		 = data;
			
			return msg;
		}
		#endregion
	}
}
