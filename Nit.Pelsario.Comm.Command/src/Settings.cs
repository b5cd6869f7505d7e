/*
 * Holds a 16-bit master clock and moves it in and out of FieldINFO as two bytes, high byte first.
 * Settings decodes in its hiding FieldINFO setter and encodes in UpdateFieldINFO, which Init and
 * InitAsk call and which ends by calling CalculateFCS. The three subclasses share FieldFC 0xF0,
 * 0x06 and differ in FieldFT (0x7E, 0x7F, 0x7D) and FieldPD. For FieldFT 0x7E, UpdateFieldINFO
 * clears the payload instead of writing the clock.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[GuidAttribute("9DADC4A5-CBC2-4d69-BFD5-65165E02C6F6")]
	public class Settings : Nit.Pelsario.Comm.Command.Message, IMessage, IParse
	{
		[DispId(40)]
		public UInt16 MasterClock;

		[DispId(49)]
		public new byte[] FieldINFO
		{
			get
			{
				return base.FieldINFO;
			}
			set
			{
				base.FieldINFO = value;
				// With null or fewer than 2 bytes, MasterClock keeps its previous value; e.g.
				// {0x03, 0xE8} gives 1000.
				if ( value != null && value.Length >= 2 )
				{
					byte[] b = {value[1], value[0]};
					MasterClock = BitConverter.ToUInt16(b, 0);
				}
			}
		}

		public Settings() {}

		/// <summary>
		/// Takes over the header, payload and FieldFCS of st. FieldINFO goes through the decoding
		/// setter, so MasterClock is refilled from st's payload.
		/// </summary>
		protected Settings(Settings st)
		{
    		FieldFT = st.FieldFT;
			FieldFC = st.FieldFC;
			FieldPD = st.FieldPD;
			FieldINFO = st.FieldINFO;
		    FieldFCS = st.FieldFCS;
		}

		[DispId(50)]
		public void Init(
			UInt16 master_clock)
		{
			// Must come before UpdateFieldINFO, which encodes MasterClock.
			MasterClock = master_clock;

			UpdateFieldINFO();
		}

		[DispId(51)]
		public void InitAsk()
		{
			UpdateFieldINFO();
		}

		[DispId(53)]
		public new Nit.Pelsario.Comm.Command.IMessage Clone()
		{
			return new Settings(this);
		}

		[DispId(54)]
		public new string ToString()
		{
			return "Settings";
		}

		protected void UpdateFieldINFO()
		{
			// For FieldFT 0x7E the payload is set to null through the setter, which leaves
			// MasterClock untouched.
			if ( FieldFT == (byte)0x7E )
			{
				FieldINFO = null;
			}
			else
			{
				// Encodes e.g. 1000 (0x03E8) as 0x03, 0xE8; writing through base keeps the decoder
				// from running.
				base.FieldINFO = new byte[2];
				base.FieldINFO[0] = (byte)(MasterClock >> 8);
				base.FieldINFO[1] = (byte)(MasterClock);
			}

			// Called last, once FieldINFO has its final contents.
			CalculateFCS();
		}
	}

	[ClassInterface( ClassInterfaceType.AutoDual )]
	[GuidAttribute("5A77F2F2-8006-439a-B50B-6EB68F04290B")]
	public class AskSettings : Settings, IMessage, IParse
	{
		public AskSettings()
		{
			FieldFT = (byte)0x7E;

			FieldFC = new byte[2];
			FieldFC[0]= (byte)0xF0;
			FieldFC[1] = (byte)0x06;

			byte[] btPD1 = new byte[1]; // 0x00
			FieldPD = btPD1;
		}

		[DispId(60)]
		public new Nit.Pelsario.Comm.Command.IMessage Clone()
		{
			// The clone is a freshly constructed AskSettings; no state of this instance is copied.
			return new AskSettings();
		}

		[DispId(61)]
		public new string ToString()
		{
			return "AskSettings";
		}
	}

	[ClassInterface( ClassInterfaceType.AutoDual )]
	[GuidAttribute("F5D9192D-78A9-4585-9124-F95BF232B3D2")]
	public class ResponseSettings : Settings, IMessage, IParse
	{
		public ResponseSettings()
		{
			FieldFT = (byte)0x7F;

			FieldFC = new byte[2];
			FieldFC[0]= (byte)0xF0;
			FieldFC[1] = (byte)0x06;

			byte[] btPD1 = {(byte)0x02}; // 0x02
			FieldPD = btPD1;
		}

		public ResponseSettings(
			UInt16 master_clock) : this()
		{
			Init(master_clock);
		}

		private ResponseSettings(Settings st):base(st) {}

		[DispId(60)]
		public new Nit.Pelsario.Comm.Command.IMessage Clone()
		{
			// Rebuilt from MasterClock through Init, so the clone's FieldINFO is freshly encoded
			// rather than copied, and CalculateFCS runs for it.
			return new ResponseSettings(MasterClock);
		}

		[DispId(61)]
		public new string ToString()
		{
			return "ResponseSettings";
		}
	}

	[GuidAttribute("C4837D47-B126-4816-945C-387815E7A38E")]
	[ClassInterface( ClassInterfaceType.AutoDual )]
	public class ExecuteSettings : Settings, IMessage, IParse
	{
		public ExecuteSettings()
		{
			FieldFT = (byte)0x7D;

			FieldFC = new byte[2];
			FieldFC[0]= (byte)0xF0;
			FieldFC[1] = (byte)0x06;

			byte[] btPD1 = {(byte)0x02}; // 0x02
			FieldPD = btPD1;
		}

		public ExecuteSettings(
			UInt16 master_clock) : this()
		{
			Init(master_clock);
		}

		private ExecuteSettings(Settings st):base(st) {}

		[DispId(60)]
		public new Nit.Pelsario.Comm.Command.IMessage Clone()
		{
			// Same rebuild-through-Init path as ResponseSettings.Clone, with this class's FieldFT
			// and FieldPD from its constructor.
			return new ExecuteSettings(MasterClock);
		}

		[DispId(61)]
		public new string ToString()
		{
			return "ExecuteSettings";
		}
	}
}
