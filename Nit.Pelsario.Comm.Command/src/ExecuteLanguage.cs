namespace Nit.Pelsario.Comm.Command
{
	using System;
using System.Runtime.InteropServices;
	using Nit.Pelsario.ByteArrayEditor;

	/// <summary>
	/// message from supervisor to comm to set the selected language
	/// whitin the available (define) on plant setup phase
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual), Guid("18B0FBD0-8CE6-4b9e-8BAB-3BF3D7349286")]
	public class	ExecuteLanguage	: Language, IMessage
	{
		/// <summary>
		/// default constructor
		/// </summary>
		public ExecuteLanguage() : base()
		{
			// aggiorno cio che eredito da base
			FieldFT = 125; 
			FieldFC	= new byte[]{0x61};
			FieldPD	= new byte[]{1};
			FieldINFO	= new byte[]{0};
		}
		
		/// <summary>
		/// constructor
		/// </summary>
		/// <param name="progrInsideGroupCode">codice progrsivo nel gruppo di appartenenza</param>
		public ExecuteLanguage( byte progrInsideGroupCode) : this()
		{
			Init(progrInsideGroupCode);
		}
		#region Init
		/// <summary>
		/// set fields content
		/// </summary>
		/// <param name="progrInsideGroupCode">codice progrsivo nel gruppo di appartenenza</param>
		[DispId(50)]
		public void Init( byte progrInsideGroupCode)
		{
			// aggiorno cio che eredito da base
			FieldFT = 125; 
			FieldFC	= new byte[]{0x61};
			FieldPD	= new byte[]{1};
			FieldINFO	= new byte[]{progrInsideGroupCode};

			// setto gli specifici
			ProgrInsideGroupCode = progrInsideGroupCode;
		}
		#endregion
		
		#region IMessage override methods
		/// <summary>
		/// see base class
		/// </summary>
		[DispId(51)]
		new public string ToString()
		{
			return "ExecuteLanguage";
		}

		/// <summary>
		/// See base class
		/// </summary>
		[DispId(52)]
		new public IMessage Clone()
		{
			ExecuteLanguage		msg;
			
			msg 		= new ExecuteLanguage();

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
