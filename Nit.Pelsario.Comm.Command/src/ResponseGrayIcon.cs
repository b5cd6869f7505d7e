namespace Nit.Pelsario.Comm.Command
{
	using System;
	using System.Runtime.InteropServices;

	/// <summary>
	/// message from comm to supervisor with the icon picture
	/// needed for pocket updates
	/// </summary>
	[Guid("E361EEF7-3681-48a6-8ACB-03C9D291FCE1"), ClassInterface(ClassInterfaceType.AutoDual)]
	public class ResponseGrayIcon	: GrayIcon, IMessage
	{
		/// <summary>
		/// default constructor
		/// </summary>
		public ResponseGrayIcon(): base()
		{
			FieldFT = 127; 
			FieldFC	= new byte[]{0x6B};
			FieldPD	= new byte[]{5, 0, 0};
		}

		/// <summary>
		/// constructor
		/// </summary>
		/// <param name="iconProgressiveIndex">icona progressiva</param>
		/// <param name="widthPixel">larghezza pixel bitmap</param>
		/// <param name="heightPixel">altezza pixel bitmap</param>
		/// <param name="bitmapArray">array bytes rappresentativi bitmap</param>
		public ResponseGrayIcon( UInt16 iconProgressiveIndex, Byte widthPixel, Byte heightPixel,
								byte[] bitmapArray): this()
		{
			Init( (Int16)iconProgressiveIndex,widthPixel,heightPixel,ref bitmapArray);
		}

		#region Init
		/// <summary>
		/// set fields content
		/// </summary>
		/// <param name="iconProgressiveIndex">icona progressiva</param>
		/// <param name="widthPixel">larghezza pixel bitmap</param>
		/// <param name="heightPixel">altezza pixel bitmap</param>
		/// <param name="bitmapArray">array bytes rappresentativi bitmap</param>
		[DispId(50)]
		public void Init( Int16 iconProgressiveIndex, Byte widthPixel, Byte heightPixel,
						ref	byte[] bitmapArray)
		{
			// numero degli elementi 
			long	numElementi = 0;
			long	fieldpd = ((UInt16)widthPixel * (UInt16)heightPixel) +4;	
			
			if(bitmapArray != null)
				numElementi = bitmapArray.Length;

			FieldFT = 127; 
			FieldFC	= new byte[]{0x6B};
			FieldPD	= new byte[]{5, (byte)(fieldpd >> 8), (byte)fieldpd };

			byte[] temp				= new byte[(4 + numElementi)];
			temp[0]					= (byte)((UInt16)iconProgressiveIndex >> 8);
			temp[1]					= (byte)((UInt16)iconProgressiveIndex);
			temp[2]					= widthPixel;
			temp[3]					= heightPixel;
			int i = 0;
			for(i=0; i<numElementi; i++)
			{
				temp[4 + i]				= bitmapArray[i];
			}
			
			// fields update
			base.FieldINFO			= temp;
			IconProgressiveIndex	= iconProgressiveIndex;
			WidthPixel				= widthPixel;
			HeightPixel				= heightPixel;
			BitmapArray				= bitmapArray;
			
		}
		#endregion
		
		/// <summary>
		/// object info without any header or border field
		/// </summary>
		[DispId(51)]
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
					&&	(value.Length >= 4)
				  )
				{
					// dissect
					byte[] tempArr				= new byte[2];
					tempArr[1]					= FieldINFO[0];
					tempArr[0]					= FieldINFO[1];
					IconProgressiveIndex			= BitConverter.ToInt16(tempArr,0);
					WidthPixel					= FieldINFO[2];
					HeightPixel					= FieldINFO[3];
					BitmapArray					= new byte[(FieldINFO.Length - 4)];
					for(int i= 4; i<FieldINFO.Length; i++)
					{
						BitmapArray[i - 4]		= FieldINFO[i];
					}
				}
			}
		}
		
		#region IMessage override methods
		/// <summary>
		/// see base class
		/// </summary>
		[DispId(52)]
		new public string ToString()
		{
			return "ResponseGrayIcon";
		}

		/// <summary>
		/// See base class
		/// </summary>
		[DispId(53)]
		new public IMessage Clone()
		{
			ResponseGrayIcon		msg;
			
			msg 		= new ResponseGrayIcon();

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
