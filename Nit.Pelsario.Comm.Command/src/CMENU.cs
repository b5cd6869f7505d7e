using System ;
using System.Runtime.InteropServices ;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// For Menu/0x08, AskMenuVoice, struttura di ritorno per AskMenuVoice.
	/// </summary>
	/// <remarks> Data una pagina ed una voce di menu, la risposta contiene le informazioni
	/// relative alla voce di menu (funzione, icona, testo, ....). Se la richiesta include 
	/// 255 appare la prima voce disponibile nella pagina indicata
	/// </remarks>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("8A6AE5FE-B244-4d70-B820-F63F74A2BACE")]
	public class AskMenuVoice : MenuVoice , IMessage, IParse
	{
		public AskMenuVoice() : base()
		{
			FieldPD = new byte[] { 0x00 } ;
			FieldFT = 0x7E ;
			FieldFC = new byte[] { 0x75 } ;
		}

		[DispId(50)]
		public new String ToString()
		{
			return "AskMenuVoice" ;
		}

		[DispId(51)]
		public new IMessage Clone()
		{
			AskMenuVoice THIS = new AskMenuVoice() ;

			if ( FieldPD != null )
			{
				THIS.FieldPD = new byte[ FieldPD.Length ] ;
				for ( int i = 0; i < FieldPD.Length; i ++ )
				{
					THIS.FieldPD[i] = FieldPD[i] ;
				}
			}

			if ( FieldINFO != null )
			{
				byte[] info = new byte[ FieldINFO.Length ] ;
				for ( int i = 0; i < FieldINFO.Length; i ++ )
				{
					info[i] = FieldINFO[i] ;
				}
				THIS.FieldINFO = info ;
			}
			return THIS ;
		}

	}

	/// <summary>
	/// For Menu/0x08, AskMenuVoice, struttura di ritorno per AskMenuVoice.
	/// </summary>
	/// <remarks> Data una pagina ed una voce di menu, la risposta contiene le informazioni
	/// relative alla voce di menu (funzione, icona, testo, ....). Se la richiesta include 
	/// 255 appare la prima voce disponibile nella pagina indicata
	/// </remarks>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("C339DA2C-A692-4aeb-8D65-9A7901C49DEF")]
	public class ResponseMenuVoice : MenuVoice , IMessage, IParse
	{
		public ResponseMenuVoice() : base() 
		{
			FieldFT = 0x7F ;
			FieldFC = new byte[] { 0x75 } ;
			FieldPD = new byte[] { 0x05 , 0x00 , 0x0E } ;
			FieldINFO = new byte[ 14 ] ;
		}

		public ResponseMenuVoice( byte page , byte position , ushort funct , ulong arg , ushort textIndex , ushort iconIndex ) : this() 
		{
			Init( page , position , (short)funct , (long)arg , (short)textIndex , (short)iconIndex ) ; 
		}

		/// <summary>
		/// Init 
		/// </summary>
		/// <param name="page"></param>
		/// <param name="position"></param>
		/// <param name="funct"></param>
		/// <param name="arg"></param>
		/// <param name="textIndex"></param>
		/// <param name="iconIndex"></param>
		[DispId(50)]
		public void Init( byte page , byte position , short funct , long arg , short textIndex , short iconIndex ) 
		{
			FieldFT = 0x7F ;
			FieldFC = new byte[] { 0x75 } ;
			FieldPD = new byte[] { 0x05 , 0x00 , 0x0E } ;
			FieldINFO = new byte[ 14 ] ;

			FieldINFO[ 0] = page ;
			FieldINFO[ 1] = position ;
			FieldINFO[ 2] = (byte)( ((ushort)funct) >> 8 ) ;
			FieldINFO[ 3] = (byte)( (ushort)funct ) ;
			FieldINFO[ 4] = (byte)( arg >> 40 ) ;
			FieldINFO[ 5] = (byte)( arg >> 32 ) ;
			FieldINFO[ 6] = (byte)( arg >> 24 ) ;
			FieldINFO[ 7] = (byte)( arg >> 16 ) ;
			FieldINFO[ 8] = (byte)( arg >>  8 ) ;
			FieldINFO[ 9] = (byte)( arg ) ;
			FieldINFO[10] = (byte)( ((ushort)textIndex) >> 8 ) ;
			FieldINFO[11] = (byte)( (ushort)textIndex ) ;
			FieldINFO[12] = (byte)( ((ushort)iconIndex) >> 8 ) ;
			FieldINFO[13] = (byte)( (ushort)iconIndex ) ;

			Page = page ;
			Position = position ;
			Function = funct ;
			Argument = arg ;
			TextIndex = textIndex ;
			IconIndex = iconIndex ;
		}

		[DispId(51)]
		public new String ToString()
		{
			return "ResponseMenuVoice" ;
		}

		[DispId(52)]
		public new IMessage Clone()
		{
			ResponseMenuVoice THIS = new ResponseMenuVoice() ;

			if ( FieldPD != null )
			{
				THIS.FieldPD = new byte[ FieldPD.Length ] ;
				for ( int i = 0; i < FieldPD.Length; i ++ )
				{
					THIS.FieldPD[i] = FieldPD[i] ;
				}
			}

			if ( FieldINFO != null )
			{
				byte[] info = new byte[ FieldINFO.Length ] ;
				for ( int i = 0; i < FieldINFO.Length; i ++ )
				{
					info[i] = FieldINFO[i] ;
				}
				THIS.FieldINFO = info ;
			}
			return THIS ;
		}

	}


	/// <summary>
	/// For Menu/0x08, "presto", struttura di ritorno per ExecuteMenuVoice.
	/// </summary>
	/// <remarks> ExecuteMenuVoice serve ad eseguire la funzione a comando corrispondente alla voce di menu della pagina e posizione definite nella richiesta.
	/// Ritorna le informazioni correlate alla funzione eseguita, le quali prevedono funzione, icona, testo, ....
	/// </remarks>
	[Guid("1493BDA4-9CDA-4620-8D0A-062CE01BCEBC")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ExecuteMenuVoice : MenuVoice , IMessage, IParse
	{
		public ExecuteMenuVoice() : base() 
		{
			FieldFT = 0x7D ;
			FieldFC = new byte[] { 0x75 } ;
			FieldPD = new byte[] { 0x05 , 0x00 , 0x0E } ;
			FieldINFO = new byte[ 14 ] ;
		}

		public ExecuteMenuVoice( byte page , byte position , ushort funct , ulong arg , ushort textIndex , ushort iconIndex ) : this() 
		{
			Init( page , position , (short)funct , (long)arg , (short)textIndex , (short)iconIndex ) ; 
		}

		/// <summary>
		/// Init 
		/// </summary>
		/// <param name="page"></param>
		/// <param name="position"></param>
		/// <param name="funct"></param>
		/// <param name="arg"></param>
		/// <param name="textIndex"></param>
		/// <param name="iconIndex"></param>
		[DispId(50)]
		public void Init( byte page , byte position , short funct , long arg , short textIndex , short iconIndex ) 
		{
			FieldFT = 0x7D ;
			FieldFC = new byte[] { 0x75 } ;
			FieldPD = new byte[] { 0x05 , 0x00 , 0x0E } ;
			FieldINFO = new byte[ 14 ] ;

			FieldINFO[ 0] = page ;
			FieldINFO[ 1] = position ;
			FieldINFO[ 2] = (byte)( ((ushort)funct) >> 8 ) ;
			FieldINFO[ 3] = (byte)( (ushort)funct ) ;
			FieldINFO[ 4] = (byte)( arg >> 40 ) ;
			FieldINFO[ 5] = (byte)( arg >> 32 ) ;
			FieldINFO[ 6] = (byte)( arg >> 24 ) ;
			FieldINFO[ 7] = (byte)( arg >> 16 ) ;
			FieldINFO[ 8] = (byte)( arg >>  8 ) ;
			FieldINFO[ 9] = (byte)( arg ) ;
			FieldINFO[10] = (byte)( ((ushort)textIndex) >> 8 ) ;
			FieldINFO[11] = (byte)( (ushort)textIndex ) ;
			FieldINFO[12] = (byte)( ((ushort)iconIndex) >> 8 ) ;
			FieldINFO[13] = (byte)( (ushort)iconIndex ) ;

			Page = page ;
			Position = position ;
			Function = funct ;
			Argument = arg ;
			TextIndex = textIndex ;
			IconIndex = iconIndex ;
		}

		[DispId(51)]
		public new String ToString()
		{
			return "ExecuteMenuVoice" ;
		}

		[DispId(52)]
		public new IMessage Clone()
		{
			ExecuteMenuVoice THIS = new ExecuteMenuVoice() ;

			if ( FieldPD != null )
			{
				THIS.FieldPD = new byte[ FieldPD.Length ] ;
				for ( int i = 0; i < FieldPD.Length; i ++ )
				{
					THIS.FieldPD[i] = FieldPD[i] ;
				}
			}

			if ( FieldINFO != null )
			{
				byte[] info = new byte[ FieldINFO.Length ] ;
				for ( int i = 0; i < FieldINFO.Length; i ++ )
				{
					info[i] = FieldINFO[i] ;
				}
				THIS.FieldINFO = info ;
			}
			return THIS ;
		}

	}
}
