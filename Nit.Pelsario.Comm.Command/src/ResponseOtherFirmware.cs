namespace Nit.Pelsario.Comm.Command
{
	using System;
	using System.Runtime.InteropServices;

	/// <summary>
	/// Risposta richiesta versione firmware di uno dei other firmware installati a bordo 
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual), Guid("AD8093A3-E801-46D4-BAC5-4F1BE533E7C6")]
	public class	ResponseOtherFirmware	: OtherFirmware, IMessage
	{
		/// <summary>
		/// default constructor
		/// </summary>
		public ResponseOtherFirmware() : base()
		{
			FieldFT	= 127;
			FieldFC	= new byte[]{0x7B};
			FieldPD	= new byte[]{4};
		}
		
		/// <summary>
		/// constructor
		/// </summary>
		/// <param name="index">indice firmware</param>
		/// <param name="version">versione firmware</param>
		/// <param name="release">release firmware</param>
		/// <param name="build">build firmware</param>
		public ResponseOtherFirmware( byte index, byte version, byte release, byte build) : this()
		{
			Init( index, version, release, build);
		}
		
		#region Init
		/// <summary>
		/// set fields content
		 /// </summary>
		/// <param name="index">indice firmware</param>
		/// <param name="version">versione firmware</param>
		/// <param name="release">release firmware</param>
		/// <param name="build">build firmware</param>
		[DispId(50)]
		public void Init( byte index, byte version, byte release, byte build)
		{
			FieldFT			= 127;
			FieldFC			= new byte[]{0x7B};
			FieldPD			= new byte[]{4};
			
			int		dataLen = 4;

			byte[]	temp	= new	byte[dataLen];

			temp[0]			= index;
			temp[1]			= version;
			temp[2]			= release;
			temp[3]			= build;

			FieldINFO		= temp;

			Index			= index;
			Version			= version;
			Release			= release;
			Build			= build;
		}
		#endregion

		#region IMessage override methods
		/// <summary>
		/// see base class
		/// </summary>
		[DispId(51)]
		new public string ToString()
		{
			return "ResponseOtherFirmware";
		}

		/// <summary>
		/// See base class
		/// </summary>
		[DispId(52)]
		new public IMessage Clone()
		{
			ResponseOtherFirmware		msg;
			
			msg 		= new ResponseOtherFirmware();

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
