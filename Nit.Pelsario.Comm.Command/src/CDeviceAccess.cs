/*
 * Defines messages that carry a one-byte device state and a five-byte linguistic-group record.
 * State and LingGroup hide FieldINFO so that assigning the raw payload also unpacks it into
 * properties that only the assembly can set. Subclasses fix the header bytes in their constructors
 * (FieldFT 0x7E, 0x7F or 0x7D; FieldFC 0x79 or 0x62), and the response and execute forms add Init
 * to build the payload. Clone recreates the concrete type, copies FieldPD and FieldINFO into fresh
 * arrays and re-runs the unpacking on the copy.
 */
using System ;
using System.Runtime.InteropServices ;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("0B20E76A-FF64-4b7b-BAEA-031AA59D82C0")]
	public class State : Message , IMessage, IParse
	{
		/// <summary>
		/// Copy of FieldINFO[0]; outside the assembly it changes only through FieldINFO.
		/// </summary>
		private byte deviceState ;
		public State()
		{
		}
		[DispId(40)]
		public byte DeviceState
		{
			get { return deviceState ; }
			internal set { deviceState = value ; }
		}
		[DispId(41)]
		public new byte[] FieldINFO
		{
			get { return base.FieldINFO ; }
			set
			{
				base.FieldINFO = value ;
				// A null or empty payload is stored but leaves DeviceState at its earlier value;
				// for { 0x02 } it becomes 0x02, and extra bytes are ignored.
				if ( value != null && value.Length > 0 )
					DeviceState = FieldINFO[0] ;
			}
		}

		[DispId(42)]
		public new String ToString()
		{
			return "State" ;
		}

		[DispId(43)]
		public new IMessage Clone()
		{
			// The copy's FieldFT and FieldFC come from its constructor; only FieldPD and FieldINFO
			// come from this instance, and the payload passes through the setter so DeviceState is
			// derived again.
			State THIS = new State() ;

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
	/// For 0x7F, AskState, struttura di ritorno per AskState.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("68A747FE-090B-4c93-B1A3-A771D4F874D4")]
	public class AskState : State , IMessage, IParse
	{
		/// <summary>
		/// Request form: FieldPD is the single byte 0x00 and FieldINFO is left unset.
		/// </summary>
		public AskState() : base()
		{
			FieldPD = new byte[] { 0x00 } ;
			FieldFT = 0x7E ;
			FieldFC = new byte[] { 0x79 } ;
		}

		[DispId(50)]
		public new String ToString()
		{
			return "AskState" ;
		}

		[DispId(51)]
		public new IMessage Clone()
		{
			AskState THIS = new AskState() ;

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
	/// For 0x7F, ResponseState, struttura di ritorno per ResponseState.
	/// </summary>
	[Guid("E14A48C0-B27D-44e0-A747-A54C0E4EE3D4")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ResponseState : State , IMessage, IParse
	{
		public ResponseState() : base()
		{
			FieldFT = 0x7F ;
			FieldFC = new byte[] { 0x79 } ;
			FieldPD = new byte[] { 0x01 } ;
			// Goes through the State setter, so DeviceState starts at 0; FieldPD's 0x01 equals
			// this one-byte payload length.
			FieldINFO = new byte[ 1 ] ;
		}

		public ResponseState( byte deviceState ) : this()
		{
			Init( deviceState ) ;
		}

		[DispId(50)]
		public void Init( byte deviceState ) 
		{
			// Init resets FieldFC and FieldPD along with the payload, so it restores these header
			// bytes even if a caller changed them; FieldFT stays as the constructor set it.
			FieldFC = new byte[] { 0x79 } ;
			FieldPD = new byte[] { 0x01 } ;
			FieldINFO = new byte[] { deviceState } ;
			// Repeats the value the FieldINFO setter already stored.
			DeviceState = deviceState ;
		}

		[DispId(51)]
		public new String ToString()
		{
			return "ResponseState" ;
		}

		[DispId(52)]
		public new IMessage Clone()
		{
			ResponseState THIS = new ResponseState() ;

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
	/// For 0x7D, 
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("5399E372-16B8-4e74-849A-0C6435ABBE0D")]
	public class ExecuteState : State , IMessage, IParse
	{
		public ExecuteState() : base()
		{
			// Same payload layout as ResponseState; only FieldFT differs (0x7D instead of 0x7F).
			FieldFT = 0x7D ;
			FieldFC = new byte[] { 0x79 } ;
			FieldPD = new byte[] { 0x01 } ;
			FieldINFO = new byte[ 1 ] ;
		}

		public ExecuteState( byte deviceState ) : this()
		{
			Init( deviceState ) ;
		}

		[DispId(50)]
		public void Init( byte deviceState ) 
		{
			FieldFC = new byte[] { 0x79 } ;
			FieldPD = new byte[] { 0x01 } ;
			FieldINFO = new byte[] { deviceState } ;
			DeviceState = deviceState ;
		}

		[DispId(51)]
		public new String ToString()
		{
			return "ExecuteState" ;
		}

		[DispId(52)]
		public new IMessage Clone()
		{
			ExecuteState THIS = new ExecuteState() ;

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

	[Guid("40F0A3A5-CECE-4611-8538-C7A238304DF9")]
	public class LingGroup : Message , IMessage, IParse
	{
		/// <summary>
		/// Unpacked from FieldINFO bytes 0 to 4 in declaration order.
		/// </summary>
		private byte btLinguisticGroupCode ;
		private byte version ;
		private byte release ;
		private byte build ;
		private byte totLangNum ;

		[DispId(40)]
		public byte BtLinguisticGroupCode
		{
			get { return btLinguisticGroupCode ; }
			internal set { btLinguisticGroupCode = value ; }
		}
		[DispId(41)]
		public byte Version
		{
			get { return version ; }
			internal set { version = value ; }
		}
		[DispId(42)]
		public byte Release
		{
			get { return release ; }
			internal set { release = value ; }
		}
		[DispId(43)]
		public byte Build
		{
			get { return build ; }
			internal set { build = value ; }
		}
		[DispId(44)]
		public byte TotLangNum
		{
			get { return totLangNum ; }
			internal set { totLangNum = value ; }
		}

		[DispId(45)]
		public new byte[] FieldINFO
		{
			get { return base.FieldINFO ; }
			set
			{
				base.FieldINFO = value ;
				// Payloads under five bytes are stored but unpack nothing, so all five properties
				// keep their earlier values; { 0x01, 0x02, 0x03, 0x04, 0x05 } gives code 0x01,
				// Version 0x02, Release 0x03, Build 0x04, TotLangNum 0x05.
				if ( value != null && value.Length >= 5 )
				{
					BtLinguisticGroupCode = FieldINFO[0] ;
					Version = FieldINFO[1] ;
					Release = FieldINFO[2] ;
					Build = FieldINFO[3] ;
					TotLangNum = FieldINFO[4] ;
				}
			}
		}

		[DispId(46)]
		public new String ToString()
		{
			return "LingGroup" ;
		}

		[DispId(47)]
		public new IMessage Clone()
		{
			LingGroup THIS = new LingGroup() ;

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

		/// <summary>
		/// Sets no header bytes; AskLingGroup supplies its own.
		/// </summary>
		public LingGroup()
		{
		}
	}

	/// <summary>
	/// For 0x7F/0x04, 
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("27663BA0-CBDA-4b19-9BAB-B1EB0E5E18AC")]
	public class AskLingGroup : LingGroup , IMessage, IParse
	{
		/// <summary>
		/// Request with FieldFC 0x62, FieldPD 0x00 and no payload.
		/// </summary>
		public AskLingGroup() : base()
		{
			FieldPD = new byte[] { 0x00 } ;
			FieldFT = 0x7E ;
			FieldFC = new byte[] { 0x62 } ;
		}

		[DispId(50)]
		public new String ToString()
		{
			return "AskLingGroup" ;
		}

		[DispId(51)]
		public new IMessage Clone()
		{
			AskLingGroup THIS = new AskLingGroup() ;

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
