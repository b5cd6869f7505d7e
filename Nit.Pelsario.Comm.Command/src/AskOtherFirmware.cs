namespace Nit.Pelsario.Comm.Command
{
	using System;
	using System.Runtime.InteropServices;

	/// <summary>
	/// Richiesta versione del firmware di index specificato
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual), Guid("4835E3D1-3C4B-4821-9EC0-67ACA868EFBF")]
	public class	AskOtherFirmware	: OtherFirmware, IMessage
	{
		/// <summary>
		/// default constructor
		/// </summary>
		public AskOtherFirmware() : base()
		{
			FieldFT	= 126;
			FieldFC	= new byte[]{0x7B};
			FieldPD	= new byte[]{(byte)0};
		}

		/// <summary>
		/// constructor
		/// </summary>
		/// <param name="index">indice del firmware del qualke chiedere la versione</param>
		public	AskOtherFirmware( byte index) : this()
		{
			Init( index);
		}

		#region Init
		/// <summary>
		/// set fields content
		/// </summary>
		/// <param name="index">indice del firmware del qualke chiedere la versione</param>
		[DispId(50)]
		public void Init( byte index)
		{
			FieldFT			= 126;
			FieldFC			= new byte[]{0x7B};
			int		dataLen = 1;		// c'è l'indice del firmware
			FieldPD			= new byte[]{(byte)1};
						
			byte[]	temp	= new	byte[dataLen];
			temp[0]			= index;
			FieldINFO		= temp;

			Index = index;
		}
		#endregion

		#region IMessage override methods
		/// <summary>
		/// see base class
		/// </summary>
		[DispId(51)]
		new public string ToString()
		{
			return "AskOtherFirmware";
		}

		/// <summary>
		/// See base class
		/// </summary>
		[DispId(52)]
		new public IMessage Clone()
		{
			AskOtherFirmware		msg;
			
			msg 		= new AskOtherFirmware();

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
