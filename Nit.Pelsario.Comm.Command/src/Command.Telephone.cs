/*
 * Builds the execute frame that sends a telephone prefix: FT 0x7D, FC {0xF0, 0x0A}, and a PD whose
 * first byte is 0x05 and whose last two bytes hold the INFO length, high byte first. INFO is the
 * prefix type byte followed by the prefix bytes. Init and the FieldINFO setter keep INFO, PD,
 * PrefixType and Prefix in step, and Clone relies on that setter to rebuild them.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Execution of a telephone number.
	/// </summary>
	[Guid( "D8535CD2-1A51-43dc-B909-094D86B8EE5B" )]
	[ClassInterface( ClassInterfaceType.AutoDual )]
	public class ExecuteTelephonePrefix : TelephonePrefix, IMessage
	{
		/// <summary>
		/// Initialize a new instance.
		/// </summary>
		public ExecuteTelephonePrefix()
		{
			this.FieldFT = 0x7D;
            this.FieldFC = new byte[] { 0xF0, 0x0A };
            this.FieldPD = new byte[] { 0x05, 0x00, 0x00 };
		}

		/// <summary>
		/// Initialize a new instance from prefix.
		/// </summary>
		/// <param name="prefix">Prefix to use.</param>
		[DispId( 50 )]
		public void Init( short prefixtype, ref byte [] prefix )
		{
			long len = 0;

			if( prefix != null )
			{
				len = prefix.Length;
			}

			// One extra byte holds the prefix type, so a 3-byte prefix gives dataLen 4 and PD
			// {0x05, 0x00, 0x04}.
			long dataLen = (len + 1);

			this.FieldFT = 0x7D;
			this.FieldFC = new byte[] { 0xF0, 0x0A };
			this.FieldPD = new byte[] { 0x05, (byte) ( dataLen >> 8 ), (byte) ( dataLen ) };

			byte [] info = new byte[1 + len];

			// Only the low byte of prefixtype goes into the frame.
			info[0] = (byte) prefixtype;

			for( int i = 0; i < len; ++i )
			{
				info[1 + i] = prefix[i];
			}

			// Writes the base property directly so the derived setter does not run; PrefixType and
			// Prefix are set just below instead.
			base.FieldINFO = info;

			this.PrefixType = prefixtype;
			this.Prefix = prefix;
		}

		/// <summary>
		/// Initialize a new instance from prefix.
		/// </summary>
		/// <param name="prefix">Prefix to use.</param>
		public ExecuteTelephonePrefix( ushort prefixtype, byte [] prefix )
		{
			this.Init( (short)prefixtype, ref prefix );
		}

		/// <summary>
		/// Command information
		/// </summary>
		[DispId( 51 )]
		public new byte [] FieldINFO
		{
			get
			{
				return base.FieldINFO;
			}
			set
			{
				base.FieldINFO = value;

				// A null or empty INFO is stored without touching PD, PrefixType or Prefix.
				if( ( value != null ) && ( value.Length >= 1 ) )
				{
					this.PrefixType = value[0];
					this.Prefix = new byte[this.FieldINFO.Length - 1];

					for( int i = 1; i < this.FieldINFO.Length; ++i )
					{
						this.Prefix[i - 1] = FieldINFO[i];
					}

					ushort len = Convert.ToUInt16( this.FieldINFO.Length );

					this.FieldPD = new byte[3] { 0x05, (byte) ( len >> 8 ), (byte) ( len ) };
				}
			}
		}

		[DispId( 52 )]
		public new string ToString()
		{
			return "ExecuteTelephonePrefix";
		}

		[DispId( 53 )]
		public new IMessage Clone()
		{
			ExecuteTelephonePrefix spd = new ExecuteTelephonePrefix();

			byte [] tempByte = null;
			if( this.FieldPD != null )
			{
				tempByte = new byte[this.FieldPD.Length];
				for( int i = 0; i < this.FieldPD.Length; i++ )
				{
					tempByte[i] = this.FieldPD[i];
				}
			}
			spd.FieldPD = tempByte;
			tempByte = null;

			if( this.FieldINFO != null )
			{
				tempByte = new byte[this.FieldINFO.Length];
				for( int i = 0; i < this.FieldINFO.Length; i++ )
				{
					tempByte[i] = this.FieldINFO[i];
				}
			}
			// Setting INFO last lets its setter recompute PD from the copied INFO length.
			spd.FieldINFO = tempByte;

			return spd;
		}
	}
}
