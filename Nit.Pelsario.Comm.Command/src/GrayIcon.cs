namespace Nit.Pelsario.Comm.Command
{
	using System;
	using System.Runtime.InteropServices;
	using Nit.Pelsario.ByteArrayEditor;


	/// <summary>
	/// message for handling icon used by pocket updates
	/// </summary>
	[Guid("9320432A-88C4-46ea-B497-7D9C2D7B8F1D")]
	public class GrayIcon : Message, IMessage
	{
		/// <summary>
		/// icona progressiva
		/// </summary>
		[DispId(40)]
		public Int16 IconProgressiveIndex
		{
			get
			{
				return _IconProgressiveIndex;
			}
			internal set
			{
				_IconProgressiveIndex = value;
			}
		}
		Int16 _IconProgressiveIndex;
		
		/// <summary>
		/// larghezza in pixel
		/// </summary>
		[DispId(41)]
		public Byte WidthPixel
		{
			get
			{
				return _WidthPixel;
			}
			internal set
			{
				_WidthPixel = value;
			}
		}
		Byte _WidthPixel;
		
		/// <summary>
		/// altezza in pixel
		/// </summary>
		[DispId(42)]
		public Byte HeightPixel
		{
			get
			{
				return _HeightPixel;
			}
			internal set
			{
				_HeightPixel = value;
			}
		}
		Byte _HeightPixel;
		
		/// <summary>
		/// array dei bytes in cui è rappresentato il bitmap 
		/// </summary>
		[DispId(43)]
		public Byte[] BitmapArray
		{
			get
			{
				return _BitmapArray;
			}
			internal set
			{
				_BitmapArray = value;
			}
		}
		Byte[] _BitmapArray;
				
		/// <summary>
		/// object info without any header or border field
		/// </summary>
		[DispId(44)]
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
					BitmapArray					= new byte[FieldINFO.Length - 4];
					Array.Copy(FieldINFO, 4, BitmapArray, 0, FieldINFO.Length - 4);
				}
			}
		}

		///<summary>
		/// See base class
		/// </summary>
		[DispId(45)]
		new public string ToString()
		{
			return "GrayIcon";
		}

		/// <summary>
		/// See base class
		/// </summary>
		[DispId(46)]
		new public IMessage Clone()
		{
			GrayIcon	msg;
			
			msg 		= new GrayIcon();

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


	}
}
