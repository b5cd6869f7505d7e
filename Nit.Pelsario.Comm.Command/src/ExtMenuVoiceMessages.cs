/*
 * Defines the typed messages for extended menu voices, alarm zone information, configuration
 * values 1 to 6 and telephone prefixes, in Ask, Response and, for some families, Execute variants
 * that differ in the frame type byte FieldFT (0x7e, 0x7f or 0x7d) and in fixed FC and PD header
 * bytes. Each family base hides the inherited FieldINFO with a new property whose setter stores
 * the raw payload and then parses it into typed values. Init methods go the other way, filling
 * typed values and writing payload bytes, with multi-byte values stored high byte first. Clone
 * either rebuilds the object through a full constructor from the typed values or deep-copies the
 * PD and INFO arrays into a fresh instance. ToString is hidden to return the class name, and the
 * types are exposed to COM through fixed Guid and DispId attributes.
 */
using System;
using System.Runtime.InteropServices;


namespace Nit.Pelsario.Comm.Command
{

#region AskExtMenuVoice Class

	/// <summary>
	/// Ask request with FT 0x7e, FC 0x7a and a single zero PD byte; its typed payload members come
	/// from ExtMenuVoice.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("1515DDAC-B39D-4b0e-8B52-D64974695990")]
	public class AskExtMenuVoice : ExtMenuVoice, IMessage, IParse
	{
		public AskExtMenuVoice()
		{
			FieldFT = 0x7e;
			FieldFC = new byte[1]{0x7a};
			FieldPD = new byte[1]{0x00};
		}


		[DispId(60)]
		public new IMessage Clone()
		{
			// Builds a new default instance rather than copying members, so the clone carries only
			// the constructor's fixed header.
			return new AskExtMenuVoice();
		}

		[DispId(61)]
		public new string ToString()
		{
			return "AskExtMenuVoice";
		}
	}

#endregion AskExtMenuVoice Class



#region AskExtMenuVoiceEx Class

	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("F3CDE176-EA2A-4b4d-AA39-2496312F61EB")]
	public class AskExtMenuVoiceEx : ExtMenuVoice, IMessage, IParse
	{
		public AskExtMenuVoiceEx()
		{
			FieldFT = 0x7e;
			FieldFC = new byte[1] { 0x7a };
			FieldPD = new byte[1] { 0x02 };
		}


		/// <summary>
		/// Same header as the default constructor; InitAsk in ExtMenuVoice then takes the page and
		/// position index.
		/// </summary>
		public AskExtMenuVoiceEx(byte page, byte position_index)
		{
			FieldFT = 0x7e;
			FieldFC = new byte[1] { 0x7a };
			FieldPD = new byte[1] { 0x02 };

			InitAsk(page, position_index);
		}


		[DispId(60)]
		public new IMessage Clone()
		{
			// Rebuilds through the two-argument constructor from Page and PositionIndex, so the
			// clone gets its own header arrays.
			return new AskExtMenuVoiceEx(Page, PositionIndex);
		}

		[DispId(61)]
		public new string ToString()
		{
			return "AskExtMenuVoiceEx";
		}
	}

#endregion AskExtMenuVoiceEx Class



#region ResponseExtMenuVoice Class

	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("40A525A6-6C6A-47a4-AB59-028DCC86EBD9")]
	public class ResponseExtMenuVoice : ExtMenuVoice, IMessage, IParse
	{
		public ResponseExtMenuVoice()
		{
			FieldFT = 0x7f;
			FieldFC = new byte[1] { 0x7a };
			FieldPD = new byte[3] { 0x05, 0x00, 0x1c };
		}

		/// <summary>
		/// Full constructor: writes the Response header, then hands all thirteen values to
		/// ExtMenuVoice.Init; Clone relies on this same argument order.
		/// </summary>
		public ResponseExtMenuVoice(
			byte page, 
			ushort abs_index, 
			ushort function,  
			double arguments,  
			ushort text_index, 
			ushort icon_index, 
			ushort icon_upper_left_X_coord, 
			ushort icon_upper_left_Y_coord,
			ushort upper_left_touch_area_X,
			ushort upper_left_touch_area_Y,
			ushort touch_area_width,
			ushort touch_area_height,
			byte   position_index)
		{
			FieldFT = 0x7f;
			FieldFC = new byte[1] { 0x7a };
			FieldPD = new byte[3] { 0x05, 0x00, 0x1c };

			Init(
				page, abs_index, function, arguments,
				text_index, 
				icon_index, 
				icon_upper_left_X_coord, 
				icon_upper_left_Y_coord,
				upper_left_touch_area_X,
				upper_left_touch_area_Y,
				touch_area_width,
				touch_area_height, 
				position_index
				);
		}


		private ResponseExtMenuVoice(ExtMenuVoice emv) : base(emv) {}


		[DispId(60)]
		public new IMessage Clone()
		{
			// Copies every typed value back through the full constructor; the argument order must
			// stay matched to the parameters, since many neighbouring parameters share the ushort
			// type and a swap would still compile.
			return new ResponseExtMenuVoice(
				Page, AbsIndex, Function, Arguments, 
				TextIndex, IconIndex, 
				IconUpperLeftXcoord, IconUpperLeftYcoord, 
				UpperLeftTouchAreaX, UpperLeftTouchAreaY, 
				TouchAreaWidth, TouchAreaHeight,
				PositionIndex
				);
		}

		[DispId(61)]
		public new string ToString()
		{
			return "ResponseExtMenuVoice";
		}
	}	

#endregion ResponseExtMenuVoice Class


#region ExecuteExtMenuVoice Class

	/// <summary>
	/// Same PD layout as ResponseExtMenuVoice; only FieldFT differs, 0x7d instead of 0x7f.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("E1F6ABDC-4CB2-4e84-A4B5-64EF84AC916D")]
	public class ExecuteExtMenuVoice : ExtMenuVoice, IMessage, IParse
	{
		public ExecuteExtMenuVoice()
		{
			FieldFT = 0x7d;
			FieldFC = new byte[1] { 0x7a };
			FieldPD = new byte[3] { 0x05, 0x00, 0x1c };
		}

		public ExecuteExtMenuVoice(
			byte page, 
			ushort abs_index, 
			ushort function,  
			double arguments,  
			ushort text_index, 
			ushort icon_index, 
			ushort icon_upper_left_X_coord, 
			ushort icon_upper_left_Y_coord,
			ushort upper_left_touch_area_X,
			ushort upper_left_touch_area_Y,
			ushort touch_area_width,
			ushort touch_area_height,
			byte   position_index)
		{
			FieldFT = 0x7d;
			FieldFC = new byte[1] { 0x7a };
			FieldPD = new byte[3] { 0x05, 0x00, 0x1c };

			Init(
				page, abs_index, function, arguments,
				text_index, 
				icon_index, 
				icon_upper_left_X_coord, 
				icon_upper_left_Y_coord,
				upper_left_touch_area_X,
				upper_left_touch_area_Y,
				touch_area_width,
				touch_area_height, 
				position_index
				);
		}


		private ExecuteExtMenuVoice(ExtMenuVoice emv) : base(emv) {}


		[DispId(60)]
		public new IMessage Clone()
		{
			return new ExecuteExtMenuVoice(
				Page, AbsIndex, Function, Arguments, 
				TextIndex, IconIndex, 
				IconUpperLeftXcoord, IconUpperLeftYcoord, 
				UpperLeftTouchAreaX, UpperLeftTouchAreaY, 
				TouchAreaWidth, TouchAreaHeight,
				PositionIndex
				);
		}

		[DispId(61)]
		public new string ToString()
		{
			return "ExecuteExtMenuVoice";
		}
	}	

#endregion ExecuteExtMenuVoice Class



#region AlarmZoneInfo Class

	/// <summary>
	/// Shared base for the alarm zone messages; its public fields mirror a seven-byte payload: zone
	/// byte 0, AI_Address in bytes 1-2, TechnicalType in byte 3, Active_Present in byte 4 and Text
	/// in bytes 5-6.
	/// </summary>
	[Guid("AA346D9A-DD23-4d8b-924B-89C9BDE1B94E")]
	public class AlarmZoneInfo : Message, IMessage, IParse
	{
		[DispId(39)] public byte			   Id_Zone_Aux;
		[DispId(40)] public ushort			   AI_Address;
		[DispId(41)] public TechnicalTypeEnum  TechnicalType;
		[DispId(42)] public byte			   Active_Present;
		[DispId(43)] public ushort			   Text;


		[DispId(49)]
		public new byte[] FieldINFO
		{
			set
			{
				base.FieldINFO = value;

				// A one-byte payload, as the Ask variant carries, yields only Id_Zone_Aux; the
				// other fields keep their previous values unless at least seven bytes arrive.
				if(value != null && value.Length >= 1)
				{
					Id_Zone_Aux = value[0];


					if(value.Length >= 7)
					{
						// Bytes are swapped into ba so that BitConverter, on a little-endian host,
						// reads them high byte first: value[1]=0x01 and value[2]=0x2C give 0x012C,
						// 300.
						byte[] ba = {value[2], value[1]};
	
						AI_Address		= BitConverter.ToUInt16(ba, 0);
						// The byte is cast to the enum without a range check, so unknown codes
						// pass through as plain numbers.
						TechnicalType	= (TechnicalTypeEnum)value[3];
						Active_Present	= value[4];

						// The same buffer is reused for Text, again with the two bytes placed in
						// swapped order.
						ba[1]		 = value[5];
						ba[0]		 = value[6];

						Text = BitConverter.ToUInt16(ba, 0);	
					}
				}
			}

			get
			{
				return base.FieldINFO;
			}
		}


		public AlarmZoneInfo() : base() {}

		/// <summary>
		/// Copies header and payload array references as they are; assigning FieldINFO through this
		/// class also reparses the typed fields from that same array.
		/// </summary>
		protected AlarmZoneInfo(AlarmZoneInfo az)
		{
			FieldFT  = az.FieldFT;
			FieldFC  = az.FieldFC;
			FieldPD  = az.FieldPD;
			FieldINFO = az.FieldINFO;
			FieldFCS = az.FieldFCS;
		}


		/// <summary>
		/// Sets the typed fields first and then serializes them, because UpdateFieldINFO reads
		/// these fields; FieldFT and FieldPD must already be set, since UpdateFieldINFO picks the
		/// layout from them.
		/// </summary>
		[DispId(50)]
		public void Init(
			byte id_zone_aux, 
			ushort ai_address, 
			TechnicalTypeEnum technical_type, 
			byte active_present, 
			ushort text
			)
		{
			Id_Zone_Aux		= id_zone_aux;
			AI_Address		= ai_address;
			TechnicalType	= technical_type;
			Active_Present	= active_present;
			Text			= text;

			UpdateFieldINFO();
		}

		[DispId(51)]
		public void InitAsk()
		{
			UpdateFieldINFO();
		}

		[DispId(53)]
		public new IMessage Clone()
		{
			return new AlarmZoneInfo(this);
		}

		[DispId(54)]
		public new string ToString()
		{
			return "AlarmZoneInfo";
		}

		/// <summary>
		/// Serializes the typed fields in the layout the header selects, then calls CalculateFCS
		/// last so it works on the finished payload.
		/// </summary>
		protected void UpdateFieldINFO()
		{
			// With FieldFT 0x7e, the value the Ask variant uses, FieldPD[0] acts as a count: 1 or
			// more gives a one-byte payload holding Id_Zone_Aux, 0 gives no payload. FieldPD must
			// hold at least one byte here.
			if(FieldFT == 0x7e)
			{
				// The high byte is zero, so on a little-endian host the ushort equals FieldPD[0].
				byte[] ba = {FieldPD[0], 0x00};

				if(BitConverter.ToUInt16(ba, 0) >= 1)
				{
					base.FieldINFO = new byte[1];

					base.FieldINFO[0] = Id_Zone_Aux;
				}

				else base.FieldINFO = null;
			}

			else
			{
				// Every other frame type gets the full seven bytes, each ushort written high byte
				// first, the inverse of the FieldINFO setter.
				base.FieldINFO = new byte[7];
			
				base.FieldINFO[0] = Id_Zone_Aux;

				base.FieldINFO[1] = (byte)(AI_Address >> 8);
				base.FieldINFO[2] = (byte)AI_Address;

				base.FieldINFO[3] = (byte)TechnicalType;
				base.FieldINFO[4] = Active_Present;

				base.FieldINFO[5] = (byte)(Text >> 8);
				base.FieldINFO[6] = (byte)Text;
			}

			CalculateFCS();
		}	
	}

#endregion AlarmZoneInfo Class



#region AskAlarmZoneInfo Class

	/// <summary>
	/// FC is two bytes here, and PD 0x01 makes InitAsk produce a one-byte payload holding
	/// Id_Zone_Aux, which is still zero at this point.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("72C9EA25-83F6-4d3c-96B3-3BE60FBFF6E9")]
	public class AskAlarmZoneInfo : AlarmZoneInfo, IMessage, IParse
	{
		public AskAlarmZoneInfo() : base()
		{
			FieldFT = 0x7e;
			FieldFC = new byte[2] {0xF0, 0x00};
			FieldPD = new byte[1] {0x01};

			// Must run after the header assignments because UpdateFieldINFO branches on FieldFT
			// and FieldPD.
			InitAsk();
		}


		[DispId(60)]
		public new IMessage Clone()
		{
			return new AskAlarmZoneInfo();
		}

		[DispId(61)]
		public new string ToString()
		{
			return "AskAlarmZoneInfo";
		}
	}

#endregion AskAlarmZoneInfo Class



#region ResponseAlarmZoneInfo Class

	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("029668B8-1C28-481f-9CD5-DBCBFCC0677A")]
	public class ResponseAlarmZoneInfo : AlarmZoneInfo, IMessage, IParse
	{
		public ResponseAlarmZoneInfo() : base()
		{
			FieldFT = 0x7f;
			FieldFC = new byte[2] {0xF0, 0x00};
			// The trailing 0x00, 0x07 equals the seven-byte payload length, the same
			// high-byte-first length pair that ResponseTelephonePrefix.Init computes.
			FieldPD = new byte[3] {0x05, 0x00, 0x07};
		}

		public ResponseAlarmZoneInfo(
			byte id_zone_aux, 
			ushort ai_address, 
			TechnicalTypeEnum technical_type, 
			byte active_present, 
			ushort text
			)
		{
			FieldFT = 0x7f;
			FieldFC = new byte[2] {0xF0, 0x00};
			FieldPD = new byte[3] {0x05, 0x00, 0x07};

			// Runs after the header is set, so UpdateFieldINFO takes the seven-byte branch.
			Init(id_zone_aux, ai_address, technical_type, active_present, text);
		}


		private ResponseAlarmZoneInfo(AlarmZoneInfo az) : base(az) {}


		[DispId(60)]
		public new IMessage Clone()
		{
			// Clones through the five-value constructor, producing fresh header and payload
			// arrays.
			return new ResponseAlarmZoneInfo(Id_Zone_Aux, AI_Address, TechnicalType, Active_Present, Text);
		}

		[DispId(61)]
		public new string ToString()
		{
			return "ResponseAlarmZoneInfo";
		}
	}

#endregion ResponseAlarmZoneInfo Class



#region ExecuteAlarmZoneInfo Class

	/// <summary>
	/// Identical to ResponseAlarmZoneInfo except for FieldFT 0x7d, which also takes the seven-byte
	/// branch of UpdateFieldINFO.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("7C99D80C-AEE3-493e-9818-11FC9170C432")]
	public class ExecuteAlarmZoneInfo : AlarmZoneInfo, IMessage, IParse
	{
		public ExecuteAlarmZoneInfo() : base()
		{
			FieldFT = 0x7d;
			FieldFC = new byte[2] {0xF0, 0x00};
			FieldPD = new byte[3] {0x05, 0x00, 0x07};
		}

		public ExecuteAlarmZoneInfo(
			byte id_zone_aux, 
			ushort ai_address, 
			TechnicalTypeEnum technical_type, 
			byte active_present, 
			ushort text
			)
		{
			FieldFT = 0x7d;
			FieldFC = new byte[2] {0xF0, 0x00};
			FieldPD = new byte[3] {0x05, 0x00, 0x07};

			Init(id_zone_aux, ai_address, technical_type, active_present, text);
		}


		private ExecuteAlarmZoneInfo(AlarmZoneInfo az) : base(az) {}


		[DispId(60)]
		public new IMessage Clone()
		{
			return new ExecuteAlarmZoneInfo(Id_Zone_Aux, AI_Address, TechnicalType, Active_Present, Text);
		}

		[DispId(61)]
		public new string ToString()
		{
			return "ExecuteAlarmZoneInfo";
		}
	}

#endregion ExecuteAlarmZoneInfo Class



#region ConfigValues1To6 Class

	/// <summary>
	/// Base for the configuration-values messages: the three Cfg properties mirror payload bytes 0,
	/// 1 and 2, and their internal setters leave outside code to change them through the payload or
	/// Init.
	/// </summary>
	[Guid("7A7571C8-3FCF-4917-988D-D73233B047A3")]
	public class ConfigValues1To6 : Message, IMessage, IParse
	{
		private byte _cfg6_5;
		[DispId(40)]
		public byte Cfg6_5
		{
			get { return _cfg6_5; }
			internal set { _cfg6_5 = value; }
		}

		private byte _cfg4_3;
		[DispId(41)]
		public byte Cfg4_3
		{
			get { return _cfg4_3; }
			internal set { _cfg4_3 = value; }
		}

		private byte _cfg2_1;
		[DispId(42)]
		public byte Cfg2_1
		{
			get { return _cfg2_1; }
			internal set { _cfg2_1 = value; }
		}

		[DispId(43)]
		public new byte[] FieldINFO
		{
			set
			{
				base.FieldINFO = value;

				// Shorter payloads leave the Cfg values as they were; the reads go through the
				// stored array, which is the one just assigned.
				if(value != null && value.Length >= 3)
				{
					Cfg6_5 = FieldINFO[0];
					Cfg4_3 = FieldINFO[1];
					Cfg2_1 = FieldINFO[2];
				}
			}

			get
			{
				return base.FieldINFO;
			}
		}

		[DispId(44)]
		public new string ToString()
		{
			return "ConfigValues1To6";
		}

		[DispId(45)]
		public new IMessage Clone()
		{
			// Deep-copies PD and INFO element by element so the clone shares no buffer with this
			// instance; FT and FC are not copied, and INFO goes through the setter so the Cfg
			// values are reparsed.
			ConfigValues1To6 cv = new ConfigValues1To6();
			
			byte[] C1, Cc;

			if(FieldPD != null)
			{
				C1 = new byte[FieldPD.Length];
				
				for(int i=0; i<FieldPD.Length; i++)	C1[i] = FieldPD[i];
			}

			else C1 = null;

			cv.FieldPD = C1;


			if(FieldINFO != null)
			{
				Cc = new byte[FieldINFO.Length];

				for(int i=0; i<FieldINFO.Length; i++) Cc[i] = FieldINFO[i];
			}

			else Cc = null;

			cv.FieldINFO = Cc;

			return cv;
		}
	}

#endregion ConfigValues1To6 Class


#region AskConfigValues1To6 Class

	/// <summary>
	/// Ask form with PD 0x00; its constructor sets no payload.
	/// </summary>
	[Guid("D96D6A17-A6D9-420f-A33D-183DFCDBB5CF")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class AskConfigValues1To6 : ConfigValues1To6, IMessage, IParse
	{
		public AskConfigValues1To6() : base()
		{
			FieldFT = 0x7e;
			FieldFC = new byte[1] {0x83};
			FieldPD = new byte[1] {0x00};
		}

		
		[DispId(50)]
		public new string ToString()
		{
			return "AskConfigValues1To6";
		}

		[DispId(51)]
		public new IMessage Clone()
		{
			// Same deep copy as ConfigValues1To6.Clone, but starting from an AskConfigValues1To6
			// so the Ask header comes from its constructor.
			AskConfigValues1To6 acv = new AskConfigValues1To6();

			byte[] C1, Cc;

			if(FieldPD != null)
			{
				C1 = new byte[FieldPD.Length];
				
				for(int i=0; i<FieldPD.Length; i++)	C1[i] = FieldPD[i];
			}

			else C1 = null;

			acv.FieldPD = C1;


			if(FieldINFO != null)
			{
				Cc = new byte[FieldINFO.Length];

				for(int i=0; i<FieldINFO.Length; i++) Cc[i] = FieldINFO[i];
			}

			else Cc = null;

			acv.FieldINFO = Cc;

			return acv;
		}
	}

#endregion AskConfigValues1To6 Class



#region ResponseConfigValues1To6 Class

	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("C2835C65-0A89-45c4-8A8A-7DC28093E6B8")]
	public class ResponseConfigValues1To6 : ConfigValues1To6, IMessage, IParse
	{
		public ResponseConfigValues1To6() : base()
		{
			FieldFT = 0x7f;
			FieldFC = new byte[1] {0x83};
			// PD 0x03 matches the three payload bytes, as PD 0x04 does in the Ex variant.
			FieldPD = new byte[1] {0x03};
			// Assigning through the hiding property parses the zeroed array, so the Cfg values
			// start at 0.
			FieldINFO = new byte[3];
		}

		public ResponseConfigValues1To6(byte cfg6_5, byte cfg4_3, byte cfg2_1) : this()
		{
			Init(cfg6_5, cfg4_3, cfg2_1);
		}

		[DispId(50)]
		public void Init(byte cfg6_5, byte cfg4_3, byte cfg2_1)
		{
			// The setter parses while the new array is still all zeros; the element writes below
			// do not trigger it again, hence the explicit property assignments that follow.
			FieldINFO	 = new byte[3];

			FieldINFO[0] = cfg6_5;
			FieldINFO[1] = cfg4_3;
			FieldINFO[2] = cfg2_1;

			Cfg6_5 = cfg6_5;
			Cfg4_3 = cfg4_3;
			Cfg2_1 = cfg2_1;
		}

		
		[DispId(51)]
		public new string ToString()
		{
			return "ResponseConfigValues1To6";
		}

		[DispId(52)]
		public new IMessage Clone()
		{
			ResponseConfigValues1To6 rcv = new ResponseConfigValues1To6();

			byte[] C1, Cc;

			if(FieldPD != null)
			{
				C1 = new byte[FieldPD.Length];
				
				for(int i=0; i<FieldPD.Length; i++)	C1[i] = FieldPD[i];
			}

			else C1 = null;

			rcv.FieldPD = C1;


			if(FieldINFO != null)
			{
				Cc = new byte[FieldINFO.Length];

				for(int i=0; i<FieldINFO.Length; i++) Cc[i] = FieldINFO[i];
			}

			else Cc = null;

			rcv.FieldINFO = Cc;

			return rcv;
		}
	}

#endregion ResponseConfigValues1To6 Class


#region ResponseConfigValues1To6Ex Class

	/// <summary>
	/// Variant whose payload starts with a Device byte, shifting the three Cfg bytes to offsets 1
	/// to 3.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("A0C75249-6CA1-4f1a-94B4-139B9090107A")]
	public class ResponseConfigValues1To6Ex : ConfigValues1To6, IMessage, IParse
	{
		private byte _device;
		[DispId(50)]
		public byte Device
		{
			get { return _device; }
			set { _device = value; }
		}

		public ResponseConfigValues1To6Ex() : base()
		{
			FieldFT = 0x7f;
			FieldFC = new byte[1] {0x83};
			FieldPD = new byte[1] {0x04};
			// base here is ConfigValues1To6, whose setter parses with the three-byte layout; on
			// this zeroed array it only sets the Cfg values to 0.
			base.FieldINFO = new byte[4];
		} 

		public ResponseConfigValues1To6Ex(byte device, byte cfg6_5, byte cfg4_3, byte cfg2_1) : this()
		{
			Init(device, cfg6_5, cfg4_3, cfg2_1);
		}

		[DispId(51)]
		public new byte[] FieldINFO
		{
			set
			{
				base.FieldINFO = value;

				if(value != null && value.Length >= 4)
				{
					Device = FieldINFO[0];
					Cfg6_5 = FieldINFO[1];
					Cfg4_3 = FieldINFO[2];
					Cfg2_1 = FieldINFO[3];
				}
			}

			get
			{
				return base.FieldINFO;
			}
		}

		[DispId(52)]
		public void Init(byte device, byte cfg6_5, byte cfg4_3, byte cfg2_1)
		{
			// Written through the base property, so its parse happens before the bytes are filled
			// and uses the three-byte offsets; the assignments at the end give the typed values.
			base.FieldINFO = new byte[4];

			base.FieldINFO[0] = device;
			base.FieldINFO[1] = cfg6_5;
			base.FieldINFO[2] = cfg4_3;
			base.FieldINFO[3] = cfg2_1;

			Device = device;
			Cfg6_5 = cfg6_5;
			Cfg4_3 = cfg4_3;
			Cfg2_1 = cfg2_1;
		}
		
		[DispId(53)]
		public new string ToString()
		{
			return "ResponseConfigValues1To6Ex";
		}


		[DispId(54)]
		public new IMessage Clone()
		{
			ResponseConfigValues1To6Ex rcve = new ResponseConfigValues1To6Ex();

			byte[] C1, Cc;

			if(FieldPD != null)
			{
				C1 = new byte[FieldPD.Length];
				
				for(int i=0; i<FieldPD.Length; i++)	C1[i] = FieldPD[i];
			}

			else C1 = null;

			rcve.FieldPD = C1;


			if(FieldINFO != null)
			{
				Cc = new byte[FieldINFO.Length];

				for(int i=0; i<FieldINFO.Length; i++) Cc[i] = FieldINFO[i];
			}

			else Cc = null;

			rcve.FieldINFO = Cc;

			return rcve;
		}

	}

#endregion ResponseConfigValues1To6Ex Class



#region TelephonePrefix Class

	/// <summary>
	/// Base for the telephone prefix messages: payload byte 0 is the prefix type and the remaining
	/// bytes are the prefix itself.
	/// </summary>
	[Guid("04AD5816-19C2-4146-B5E5-5BA43258E114")]
	public class TelephonePrefix : Message, IMessage, IParse
	{
		private short _prefixType;
		[DispId(40)]
		public short PrefixType
		{
			get { return _prefixType; }
			internal set { _prefixType = value; }
		}

		private byte[] _prefix;
		[DispId(43)]
		public byte[] Prefix
		{
			get { return _prefix; }
			internal set { _prefix = value; }
		}

		[DispId(44)]
		public new byte[] FieldINFO
		{
			set
			{
				base.FieldINFO = value;

				// Only PrefixType is parsed here; Prefix is filled by the ResponseTelephonePrefix
				// setter, so through this type it keeps its earlier value.
				if(value != null && value.Length >= 1)
				{
					PrefixType = value[0];
				}
			}

			get
			{
				return base.FieldINFO;
			}
		}

		[DispId(45)]
		public new string ToString()
		{
			return "TelephonePrefix";
		}

		[DispId(46)]
		public new IMessage Clone()
		{
			TelephonePrefix tp = new TelephonePrefix();
			
			byte[] C1, Cc;

			if(FieldPD != null)
			{
				C1 = new byte[FieldPD.Length];
				
				for(int i=0; i<FieldPD.Length; i++)	C1[i] = FieldPD[i];
			}

			else C1 = null;

			tp.FieldPD = C1;


			if(FieldINFO != null)
			{
				Cc = new byte[FieldINFO.Length];

				for(int i=0; i<FieldINFO.Length; i++) Cc[i] = FieldINFO[i];
			}

			else Cc = null;

			tp.FieldINFO = Cc;

			return tp;
		}
	}
#endregion TelephonePrefix Class

#region AskTelephonePrefix Class

	/// <summary>
	/// Ask form with a two-byte FC and PD 0x00; its constructor sets no payload.
	/// </summary>
	[Guid("62FA0162-63D8-4c48-A9FC-FBF4598C3FC1")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class AskTelephonePrefix : TelephonePrefix, IMessage, IParse
	{
		public AskTelephonePrefix() : base()
		{
			FieldFT = 0x7e;
			FieldFC = new byte[2] {0xf0, 0x0a};
			FieldPD = new byte[1] {0x00};
		}


		[DispId(50)]
		public new string ToString()
		{
			return "AskTelephonePrefix";
		}

		[DispId(51)]
		public new IMessage Clone()
		{
			AskTelephonePrefix toa = new AskTelephonePrefix();

			byte[] C1, Cc;

			if(FieldPD != null)
			{
				C1 = new byte[FieldPD.Length];
				
				for(int i=0; i<FieldPD.Length; i++)	C1[i] = FieldPD[i];
			}

			else C1 = null;

			toa.FieldPD = C1;


			if(FieldINFO != null)
			{
				Cc = new byte[FieldINFO.Length];

				for(int i=0; i<FieldINFO.Length; i++) Cc[i] = FieldINFO[i];
			}

			else Cc = null;

			toa.FieldINFO = Cc;

			return toa;
		}
	}
#endregion AskTelephonePrefix Class

#region ResponseTelephonePrefix Class

	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("1297B21A-D6C7-4504-BF2C-170BC8049BFD")]
	public class ResponseTelephonePrefix : TelephonePrefix, IMessage, IParse
	{
		public ResponseTelephonePrefix() : base()
		{
			FieldFT = 0x7f;
			FieldFC = new byte[2] {0xf0, 0x0a};
			FieldPD = new byte[3] {0x05, 0x00, 0x00}; //si cambia aqui hay que cambiar el constructor
		}


		/// <summary>
		/// Builds header and payload together: PD carries 0x05 followed by the payload length, high
		/// byte first. A 3-byte prefix gives Length 4, PD {0x05, 0x00, 0x04} and payload {type, p0,
		/// p1, p2}; a null prefix gives Length 1 and a payload holding only the type.
		/// </summary>
		[DispId(50)]
		public void Init(short prefixtype, ref byte[] prefix)
		{
			long pl = 0;

			if(prefix != null) pl = prefix.Length;

			long Length = pl + 1;
			
			FieldFT = 0x7f;
			FieldFC = new byte[2] {0xf0, 0x0a};			
			// The byte casts keep only the low 16 bits of Length, so a prefix over 65534 bytes
			// would wrap the stored length.
			FieldPD = new byte[3] {0x05, (byte)(Length >> 8), (byte)Length};

			byte[] fi = new byte[1 + pl];

			// Only the low byte of prefixtype goes into the payload, while PrefixType below keeps
			// the full value; 0x0102 writes 0x02.
			fi[0] = (byte)prefixtype;

			for(int i=0; i < pl; i++)
			{
				fi[1 + i] = prefix[i];
			}

			// Assigned via base, so the TelephonePrefix setter sets only PrefixType; Prefix is set
			// directly below and holds the caller's array itself, not a copy, so later changes to
			// that array show in Prefix.
			base.FieldINFO = fi;

			PrefixType = prefixtype;
			Prefix = prefix;
		}


		/// <summary>
		/// Does not chain to the default constructor; Init sets the full header instead. The ushort
		/// is cast to short, so values above 32767 become negative.
		/// </summary>
		public ResponseTelephonePrefix(ushort prefixtype, byte[] prefix)
		{
			Init((short)prefixtype, ref prefix);
		}


		[DispId(51)]
		public new byte[] FieldINFO
		{
			set
			{
				base.FieldINFO = value;

				if(value != null && value.Length >= 1)
				{
					PrefixType = value[0];

					// A one-byte payload yields an empty Prefix; longer ones copy bytes 1 to the
					// end, so here Prefix owns its own array, unlike after Init.
					Prefix = new byte[FieldINFO.Length - 1];

					for(int i=1; i < FieldINFO.Length; i++)
					{
						Prefix[i - 1] = FieldINFO[i];
					}
				}
			}

			get
			{
				return base.FieldINFO;
			}
		}

		[DispId(52)]
		public new string ToString()
		{
			return "ResponseTelephonePrefix";
		}

		[DispId(53)]
		public new IMessage Clone()
		{
			// Starts from the default constructor, whose PD is then replaced by the copied PD
			// carrying the length Init computed.
			ResponseTelephonePrefix tpr = new ResponseTelephonePrefix();
			
			byte[] C1, Cc;

			if(FieldPD != null)
			{
				C1 = new byte[FieldPD.Length];
				
				for(int i=0; i<FieldPD.Length; i++)	C1[i] = FieldPD[i];
			}

			else C1 = null;

			tpr.FieldPD = C1;


			if(FieldINFO != null)
			{
				Cc = new byte[FieldINFO.Length];

				for(int i=0; i<FieldINFO.Length; i++) Cc[i] = FieldINFO[i];
			}

			else Cc = null;

			tpr.FieldINFO = Cc;

			return tpr;
		}
	}

#endregion ResponseTelephonePrefix Class
	
}
