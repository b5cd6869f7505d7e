using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// message from comm to supervisor with the selected language
	/// whitin the available (define) on plant setup phase
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual), Guid("C86D11CB-BACB-4b7f-8495-B8A105C32003")]
	public class	ResponseLanguage	: Language, IMessage
	{
		/// <summary>
		/// default constructor
		/// </summary>
		public ResponseLanguage() : base()
		{
			// aggiorno cio che eredito da base
			FieldFT = 127; 
			FieldFC	= new byte[]{0x61};
			FieldPD	= new byte[]{1};
			FieldINFO	= new byte[]{0};
		}

		/// <summary>
		/// constructor
		/// </summary>
		/// <param name="progrInsideGroupCode">codice progrsivo nel gruppo di appartenenza</param>
		public ResponseLanguage( byte progrInsideGroupCode) : this()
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
			FieldFT = 127; 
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
			return "ResponseLanguage";
		}

		/// <summary>
		/// See base class
		/// </summary>
		[DispId(52)]
		new public IMessage Clone()
		{
			ResponseLanguage		msg;
			
			msg 		= new ResponseLanguage();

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
