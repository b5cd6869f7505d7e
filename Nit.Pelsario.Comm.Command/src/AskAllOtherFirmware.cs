namespace Nit.Pelsario.Comm.Command
{
	using System;
	using System.Runtime.InteropServices;

	/// <summary>
	/// Richiesta versioni dei differenti firmware installati nel sistema (buttons & co)
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual), Guid("0FF11726-6259-4ADF-8C87-937736DA9972")]
	public class	AskAllOtherFirmware	: OtherFirmware, IMessage
	{
		/// <summary>
		/// default constructor
		/// </summary>
		public AskAllOtherFirmware() : base()
		{
			FieldFT	= 126;
			FieldFC	= new byte[]{123};
			FieldPD	= new byte[]{0};
		}	

		#region IMessage override methods
		/// <summary>
		/// see base class
		/// </summary>
		[DispId(50)]
		new public string ToString()
		{
			return "AskAllOtherFirmware";
		}

		/// <summary>
		/// See base class
		/// </summary>
		[DispId(51)]
		new public IMessage Clone()
		{
			AskAllOtherFirmware		msg;
			
			msg 		= new AskAllOtherFirmware();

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
