/*
 * Models a request and two response layouts for a message whose payload carries three
 * configuration bytes, optionally preceded by a device byte. Each concrete class fixes FieldFT,
 * FieldFC and FieldPD in its constructor. Assigning FieldINFO stores the raw payload in Message
 * and also unpacks it into typed byte properties, so the raw array and the properties stay in
 * step. Clone builds a fresh instance and copies FieldPD and FieldINFO into new arrays, so the
 * copy shares no array with the source.
 */
using System ;
using System.Runtime.InteropServices ;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("6A2BE72E-FB5C-45f2-991A-134E696F3910")]
	public class ConfigValues7To12 : Message , IMessage, IParse
	{
		/// <summary>
		/// Unpacked copies of FieldINFO bytes 0, 1 and 2; the setters are internal, so code outside
		/// the assembly changes them only through FieldINFO or Init.
		/// </summary>
		private byte cfg12_11 ;
		private byte cfg10_9 ;
		private byte cfg8_7 ;

		public ConfigValues7To12()
		{
		}
		[DispId(40)]
		public byte Cfg12_11
		{
			get { return cfg12_11 ; }
			internal set { cfg12_11 = value ; }
		}
		[DispId(41)]
		public byte Cfg10_9
		{
			get { return cfg10_9 ; }
			internal set { cfg10_9 = value ; }
		}
		[DispId(42)]
		public byte Cfg8_7
		{
			get { return cfg8_7 ; }
			internal set { cfg8_7 = value ; }
		}
		/// <summary>
		/// This member hides the base one rather than overriding it, so setting FieldINFO through a
		/// Message-typed reference stores the bytes without unpacking them.
		/// </summary>
		[DispId(43)]
		public new byte[] FieldINFO
		{
			get { return base.FieldINFO ; }
			set
			{
				base.FieldINFO = value ;
				// A null or shorter payload is still stored, but the properties keep their earlier
				// values; for { 0x10, 0x20, 0x30 } Cfg12_11 becomes 0x10, Cfg10_9 0x20 and Cfg8_7
				// 0x30, and any later bytes are ignored.
				if ( value != null && value.Length >= 3 )
				{
					Cfg12_11 = FieldINFO[0] ;
					Cfg10_9 = FieldINFO[1] ;
					Cfg8_7 = FieldINFO[2] ;
				}
			}
		}

		[DispId(44)]
		public new String ToString()
		{
			return "ConfigValues7To12" ;
		}

		/// <summary>
		/// The copy's FieldFT and FieldFC are whatever its constructor sets; only FieldPD and
		/// FieldINFO come from this instance.
		/// </summary>
		[DispId(45)]
		public new IMessage Clone()
		{
			ConfigValues7To12 THIS = new ConfigValues7To12() ;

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
				// Assigned through the property so the copy's typed fields are unpacked again from
				// the copied bytes.
				THIS.FieldINFO = info ;
			}
			return THIS ;
		}

	}

	/// <summary>
	/// For 0x7F/0x04, 
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("A47BD45B-95D6-4ee6-9003-3BBBDA7FB1F7")]
	public class AskConfigValues7To12 : ConfigValues7To12 , IMessage, IParse
	{
		public AskConfigValues7To12() : base()
		{
			FieldPD = new byte[] { 0x00 } ;
			FieldFT = 0x7E ;
			FieldFC = new byte[] { 0x84 } ;
		}

		[DispId(50)]
		public new String ToString()
		{
			return "AskConfigValues7To12" ;
		}

		[DispId(51)]
		public new IMessage Clone()
		{
			AskConfigValues7To12 THIS = new AskConfigValues7To12() ;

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
	/// ResponseConfigValues7To12, 
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("A4AE3D65-0849-49ad-8789-82D3FC219545")]
	public class ResponseConfigValues7To12 : ConfigValues7To12 , IMessage, IParse
	{
		/// <summary>
		/// The three-byte FieldINFO goes through the setter and zeroes the three values; FieldPD's
		/// 0x03 equals that payload length.
		/// </summary>
		public ResponseConfigValues7To12() : base() 
		{
			FieldFT = 0x7F ;
			FieldFC = new byte[] { 0x84 } ;
			FieldPD = new byte[] { 0x03 } ;
			FieldINFO = new byte[ 3 ] ;
		}

		public ResponseConfigValues7To12( byte cfg12_11 , byte cfg10_9 , byte cfg8_7 ) : this() 
		{
			Init( cfg12_11 , cfg10_9 , cfg8_7 ) ; 
		}

		/// <summary>
		/// Init 
		/// </summary>
		/// <param name="cfg12_11"></param>
		/// <param name="cfg10_9"></param>
		/// <param name="cfg8_7"></param>
		[DispId(50)]
		public void Init( byte cfg12_11 , byte cfg10_9 , byte cfg8_7 ) 
		{
			FieldINFO = new byte[] { cfg12_11 , cfg10_9 , cfg8_7 } ;
			Cfg12_11 = cfg12_11 ;
			Cfg10_9 = cfg10_9 ;
			Cfg8_7 = cfg8_7 ;
		}

		[DispId(51)]
		public new String ToString()
		{
			return "ResponseConfigValues7To12" ;
		}

		[DispId(52)]
		public new IMessage Clone()
		{
			ResponseConfigValues7To12 THIS = new ResponseConfigValues7To12() ;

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
	/// For 0x7F/0x04 + device, 
	/// </summary>
	[Guid("5B8FA95F-AA16-468d-BA64-C4E298401CD1")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ResponseConfigValues7To12Ex : ConfigValues7To12 , IMessage, IParse
	{
		private byte device = 0x00 ;
		[DispId(50)]
		public byte Device
		{
			get { return device ; }
			set { device = value ; }
		}

		[DispId(51)]
		public new byte[] FieldINFO
		{
			get { return base.FieldINFO ; }
			set
			{
				// base is ConfigValues7To12, whose setter first unpacks with the three-byte
				// layout, and the block below then overwrites it with the shifted layout: { 0x05,
				// 0x10, 0x20, 0x30 } ends as Device 0x05, Cfg12_11 0x10, Cfg10_9 0x20, Cfg8_7
				// 0x30.
				base.FieldINFO = value ;
				if ( value != null && value.Length >= 4 )
				{
					Device = FieldINFO[0] ;
					Cfg12_11 = FieldINFO[1] ;
					Cfg10_9 = FieldINFO[2] ;
					Cfg8_7 = FieldINFO[3] ;
				}
			}
		}

		public ResponseConfigValues7To12Ex() : base() 
		{
			FieldFT = 0x7F ;
			FieldFC = new byte[] { 0x84 } ;
			FieldPD = new byte[] { 0x04 } ;
			// The parent setter zeroes the config values from this empty array; Device keeps its
			// initial 0x00.
			base.FieldINFO = new byte[ 4 ] ;
		}

		public ResponseConfigValues7To12Ex( byte device , byte cfg12_11 , byte cfg10_9 , byte cfg8_7 ) : this() 
		{
			Init( device , cfg12_11 , cfg10_9 , cfg8_7 ) ; 
		}

		/// <summary>
		/// Init 
		/// </summary>
		/// <param name="device"></param>
		/// <param name="cfg12_11"></param>
		/// <param name="cfg10_9"></param>
		/// <param name="cfg8_7"></param>
		[DispId(52)]
		public void Init( byte device , byte cfg12_11 , byte cfg10_9 , byte cfg8_7 ) 
		{
			// The parent setter reads these bytes with the three-byte layout, so the explicit
			// assignments below give the properties their values.
			base.FieldINFO = new byte[] { device , cfg12_11 , cfg10_9 , cfg8_7 } ;
			Device = device ;
			Cfg12_11 = cfg12_11 ;
			Cfg10_9 = cfg10_9 ;
			Cfg8_7 = cfg8_7 ;
		}

		[DispId(53)]
		public new String ToString()
		{
			return "ResponseConfigValues7To12Ex" ;
		}

		[DispId(54)]
		public new IMessage Clone()
		{
			ResponseConfigValues7To12Ex THIS = new ResponseConfigValues7To12Ex() ;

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
				// THIS has this class's type, so the assignment reaches the four-byte setter
				// rather than the parent's.
				THIS.FieldINFO = info ;
			}
			return THIS ;
		}

	}

}
