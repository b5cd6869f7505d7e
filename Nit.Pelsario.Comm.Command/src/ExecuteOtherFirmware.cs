namespace Nit.Pelsario.Comm.Command
{
	using System;
	using System.Runtime.InteropServices;
	using Nit.Pelsario.ByteArrayEditor;

	/// <summary>
	/// esecuzione row di programmazione firmware
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual), Guid("55322296-F1B9-45CB-9281-8C5EA7269800")]
	public class	ExecuteOtherFirmware	: OtherFirmware, IMessage
	{
		/// <summary>
		/// default constructor
		/// </summary>
		public ExecuteOtherFirmware() : base()
		{
			FieldFT	= 125;
			FieldFC	= new byte[]{0x7B};
			FieldPD	= new byte[]{7};	// borderline per esecuzione row
		}
		
		/// <summary>
		/// constructor
		/// </summary>
		/// <param name="index">indice firmware</param>
		/// <param name="version">versione firmware aggiornata</param>
		/// <param name="release">release firmware aggiornata</param>
		/// <param name="build">build firmware aggiornata</param>
		/// <param name="baseaddr">base address row programmazione</param>
		/// <param name="rowdata">dati row di programmazione</param>
		public ExecuteOtherFirmware( byte index, byte version, byte release, byte build, uint baseaddr,
									 byte[] rowdata) : this()
		{
			Init( index, version, release, build, baseaddr, rowdata);
		}
		
		#region Init
		/// <summary>
		/// set fields content
		/// </summary>
		/// <param name="index">indice firmware</param>
		/// <param name="version">versione firmware aggiornata</param>
		/// <param name="release">release firmware aggiornata</param>
		/// <param name="build">build firmware aggiornata</param>
		/// <param name="baseaddr">base address row programmazione</param>
		/// <param name="rowdata">dati row di programmazione</param>
		[DispId(50)]
		public void Init( byte index, byte version, byte release, byte build, uint baseaddr, byte[] rowdata)
		{
			// calcolo lunghezza info
			int		rowDataLen = 0;

			if( rowdata != null)
				rowDataLen = rowdata.Length;

			int		dataLen = rowDataLen + 8;	// ho anche index + ver/rel/build + base addr
			
			FieldFT				= 125;
			FieldFC				= new byte[]{0x7B};
			byte[]	pd			= new byte[5];
			pd[0]				= 7;		// borderline per esecuzione row
			pd[1]				= (byte)(dataLen >> 24);
			pd[2]				= (byte)(dataLen >> 16);
			pd[3]				= (byte)(dataLen >> 8);
			pd[4]				= (byte)dataLen;
			FieldPD				= pd;

			byte[]	temp	= new	byte[dataLen];

			temp[0]			= index;
			temp[1]			= version;
			temp[2]			= release;
			temp[3]			= build;
			temp[4]			= (byte)(baseaddr >> 24);
			temp[5]			= (byte)(baseaddr >> 16);
			temp[6]			= (byte)(baseaddr >> 8);
			temp[7]			= (byte)baseaddr;

			int		i;
			
			for( i = 0; i < rowDataLen; i++)
			{
				temp[ 8 + i]	= rowdata[i];
			}

			FieldINFO		= temp;

			Index			= index;
			Version			= version;
			Release			= release;
			Build			= build;
			BaseAddr		= baseaddr;
			RowData			= rowdata;
		}
		#endregion

		#region IMessage override methods
		/// <summary>
		/// see base class
		/// </summary>
		[DispId(51)]
		new public string ToString()
		{
			return "ExecuteOtherFirmware";
		}

		/// <summary>
		/// See base class
		/// </summary>
		[DispId(52)]
		new public IMessage Clone()
		{
			ExecuteOtherFirmware		msg;
			
			msg 		= new ExecuteOtherFirmware();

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
