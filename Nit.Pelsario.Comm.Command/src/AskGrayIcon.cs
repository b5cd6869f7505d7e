namespace Nit.Pelsario.Comm.Command
{
	using System;
	using System.Runtime.InteropServices;

	/// <summary>
	/// message from supervisor to comm to ask the icon picture
	/// needed for pocket updates
	/// </summary>
	[Guid("5830F199-B709-450b-84BE-CFC08186E8AF"), ClassInterface(ClassInterfaceType.AutoDual)]
	public class AskGrayIcon : 	GrayIcon, IMessage
	{
		/// <summary>
		/// default constructor
		/// </summary>
		public AskGrayIcon(): base()
		{
			FieldFT = 126; 
			FieldFC	= new byte[]{0x6B};
			FieldPD	= new byte[]{0};
		}			

		
		#region IMessage override methods
		/// <summary>
		/// see base class
		/// </summary>
		[DispId(50)]
		new public string ToString()
		{
			return "AskGrayIcon";
		}

		/// <summary>
		/// See base class
		/// </summary>
		[DispId(51)]
		new public IMessage Clone()
		{
			AskGrayIcon		msg;
			
			msg 		= new AskGrayIcon();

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
