namespace Nit.Pelsario.Comm.Command
{
	using System;
	using System.Runtime.InteropServices;
	using Nit.Pelsario.ByteArrayEditor;

	/// <summary>
	/// Classe base per la gestione del messaggio di settaggio lingua
	/// utilizzato nel processo di setup della stazione
	/// </summary>
	[Guid("28F560AE-1866-4221-954C-7A3B01256988")]
	public class Language	:	Message, IMessage
	{
		/// <summary>
		/// default constructor
		/// </summary>
		public Language() : base()
		{
		}

		#region accessors
		// INCOMING fields from parsing, no outgoing and no inside processing
		
		/// <summary>
		/// lingua selezionata
		/// </summary>
		[DispId(40)]
		public byte ProgrInsideGroupCode
		{
			get
			{
				return _ProgrInsideGroupCode;
			}
			internal set
			{
				_ProgrInsideGroupCode = value;
			}
		}
		byte _ProgrInsideGroupCode;
		#endregion
		
		#region fields
		/// <summary>
		/// object info without any header or border field
		/// </summary>
		[DispId(41)]
		new public byte[] FieldINFO
		{
			get 
			{
				return base.FieldINFO;
			}
			set 
			{
				base.FieldINFO = value;

				if(		(value != null)
					&&	(value.Length > 0) 
				  )
				{
					// dissect
					ProgrInsideGroupCode = FieldINFO[0];
				}
			}
		}
		#endregion
		
		#region IMessage override methods
		/// <summary>
		/// see base class
		/// </summary>
		[DispId(42)]
		new public string ToString()
		{
			return "Language";
		}

		/// <summary>
		/// See base class
		/// </summary>
		[DispId(43)]
		new public IMessage Clone()
		{
			Language		msg;
			
			msg 		= new Language();
			msg.FieldFT	= FieldFT;
			msg.FieldFC	= (FieldFC != null) ? (byte[])FieldFC.Clone() : null;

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
