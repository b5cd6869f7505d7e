/*
 * Defines Ask, Execute and Response message classes for a byte-framed protocol. Each class fixes
 * its FieldFT, FieldFC and FieldPD bytes in a constructor and carries its payload in FieldINFO.
 * Init methods encode typed values into FieldINFO high byte first, and the FieldINFO setters that
 * classes redeclare decode an incoming array back into typed properties. FieldFT is 0x7e for the
 * Ask classes, 0x7d for Execute and 0x7f for Response. Most Clone methods start from a default
 * instance and copy FieldPD and FieldINFO into new arrays, so the framing comes from the
 * constructor and the decoded values are rebuilt by the setter.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Response with a four-byte INFO (device byte, ModObj high byte first, BrandLine) and PD 4,
	/// which matches that length.
	/// </summary>
	[Guid("C7F7CBE7-5917-4b5a-AA41-2E808BD2E189")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ResponseObjectModelEx : ObjectModel, IMessage, IParse
	{
		/// <summary>
		/// Backing store for Device, filled by Init or by decoding FieldINFO[0].
		/// </summary>
		private byte db;

		[DispId(50)]
		public byte Device
		{
			get
			{
				return db;
			}
			internal set
			{
				db = value;
			}
		}


		/// <summary>
		/// Hides the inherited FieldINFO so that assigning a payload also decodes it. The array is
		/// stored first and decoded only when it has at least four bytes; a null or shorter array
		/// leaves Device, ModObj and BrandLine unchanged.
		/// </summary>
		[DispId(51)]
		public new byte[] FieldINFO
		{
			get
			{
				return base.FieldINFO;
			}
			set
			{
				base.FieldINFO = value;
				if ((value != null && value.Length >= 4) == true)
				{
					Device = FieldINFO[0];
					// Bytes 1 and 2 are swapped into a buffer so that BitConverter reads them high
					// byte first on a little-endian host: INFO {7, 0x01, 0x02, 9} gives ModObj
					// 0x0102 = 258.
					byte[] data = new byte[2];
					data[1] = FieldINFO[1];
					data[0] = FieldINFO[2];
					ModObj = BitConverter.ToInt16(data,0);
					BrandLine = FieldINFO[3];
				}
			}
		}

		/// <summary>
		/// Writes a zero-filled four-byte INFO straight to the base property, so the decoding
		/// setter does not run here.
		/// </summary>
		public ResponseObjectModelEx()
		{
			FieldFT = 0x7f;
			byte[] newfc = new byte[1];
			newfc[0] = 0x80;
			FieldFC = newfc;
			byte[] newpd = new byte[1];
			newpd[0] = 4;
			FieldPD = newpd;
			byte[] info = new byte[4];
			base.FieldINFO = info;
		}


		/// <summary>
		/// The unsigned modObj is reinterpreted as short, so 0xFFFF becomes -1 but still encodes to
		/// the bytes FF FF.
		/// </summary>
		public ResponseObjectModelEx(byte device,ushort modObj,byte brandLine)
			: this()
		{
			Init(device,(short)modObj,brandLine);
		}

		/// <summary>
		/// Sets FC and PD again, encodes the payload itself and then sets the properties directly,
		/// because writing base.FieldINFO skips the decoding setter.
		/// </summary>
		[DispId(52)]
		public void Init(byte device,short modObj,byte brandLine)
		{
			byte[] newfc = new byte[1];
			newfc[0] = 0x80;
			FieldFC = newfc;
			byte[] newpd = new byte[1];
			newpd[0] = 4;
			FieldPD = newpd;
			byte[] info=new byte[4];
			info[0] = device;

			// The byte cast keeps the correct high byte even after an arithmetic shift of a
			// negative value: modObj -2 (0xFFFE) gives info[1] 0xFF and info[2] 0xFE.
			info[1]=(byte) (modObj>>8);
			info[2] = (byte)modObj;
			info[3] = brandLine;
			base.FieldINFO = info;

			this.Device = device;
			this.ModObj = modObj;
			this.BrandLine = brandLine;
		}


		/// <summary>
		/// Hides rather than overrides ToString, so this name is returned only when the call is
		/// made through this class's type.
		/// </summary>
		[DispId(53)]
		public new string ToString()
		{
			return "ResponseObjectModelEx";
		}

		/// <summary>
		/// The default instance supplies FT and FC, and PD and INFO are copied into new arrays.
		/// INFO is assigned through the decoding setter, so the copy's Device, ModObj and BrandLine
		/// come from the copied bytes.
		/// </summary>
		[DispId(54)]
		public new IMessage Clone()
		{
			ResponseObjectModelEx final = new ResponseObjectModelEx();

			byte[] newfc = null;

			if (FieldPD != null)
			{
				newfc = new byte[FieldPD.Length];
				for (int index = 0;index < FieldPD.Length;index++) newfc[index] = FieldPD[index];
			}
			final.FieldPD = newfc;

			byte[] newdata = null;

			if (FieldINFO != null)
			{
				newdata = new byte[FieldINFO.Length];
				for (int index = 0;index < FieldINFO.Length;index++) newdata[index] = FieldINFO[index];
			}
			final.FieldINFO = newdata;
			
			return final;
		}
	}
	
	/// <summary>
	/// Execute message without a device byte. INFO is ModObj high byte first, then BrandLine, with
	/// PD 3.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("6E6C4563-2C19-4447-81EB-4C1E8FEDF4B7")]
	public class ExecuteObjectModel : ObjectModel, IMessage, IParse
	{
		public ExecuteObjectModel():base()
		{
			FieldFT = 0x7d;
			byte[] newfc = new byte[1];
			newfc[0] = 0x80;
			FieldFC = newfc;
			byte[] newpd = new byte[1];
			newpd[0] = 3;
			FieldPD = newpd;
			byte[] info = new Byte[3];
			// This class does not redeclare FieldINFO, so every INFO assignment in it uses the
			// inherited property.
			FieldINFO = info;
		}

		public ExecuteObjectModel(ushort modObj,byte brandLine)
			: this()
		{
			Init((short)modObj,brandLine);
		}

		[DispId(50)]
		public void Init(short modObj,byte brandLine)
		{
			byte[] newfc = new byte[1];
			newfc[0] = 0x80;
			FieldFC = newfc;
			byte[] newpd = new byte[1];
			newpd[0] = 3;
			FieldPD = newpd;
			byte[] info = new Byte[3];
			
			// Casting to ushort makes the shift logical: modObj 0x1234 gives info {0x12, 0x34,
			// brandLine}.
			info[0] = (byte) (((ushort) modObj) >>8);
			info[1] = (byte)((ushort) modObj);
			info[2] = brandLine;

			FieldINFO = info;
			
			ModObj = modObj;
            BrandLine = brandLine;
		}

        [DispId(51)]
        public new string ToString()
		{
			return "ExecuteObjectModel";
		}

        /// <summary>
        /// Copies PD and INFO into new arrays. ModObj and BrandLine are not set here, so the copy's
        /// values depend on what the inherited FieldINFO setter does.
        /// </summary>
        [DispId(52)]
		public new IMessage Clone()
		{
            ExecuteObjectModel final = new ExecuteObjectModel();

			byte[] newfc = null;
			
			if (FieldPD != null)
			{
				newfc = new byte[FieldPD.Length];
				for (int index = 0;index < FieldPD.Length;index++) newfc[index] = FieldPD[index];
			}
			final.FieldPD = newfc;

			byte[] newdata = null;

			if (FieldINFO != null)
			{
				newdata = new byte[FieldINFO.Length];
				for (int index = 0;index < FieldINFO.Length;index++) newdata[index] = FieldINFO[index];
			}
			final.FieldINFO = newdata;
			
			return final;
		}
	}
	

	/// <summary>
	/// Execute form of ResponseObjectModelEx with FieldFT 0x7d. Its payload layout, decoding and
	/// cloning match that class.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("B4F6F8D6-1D15-41c5-A6F1-E463BAF342A3")]
	public class ExecuteObjectModelEx : ObjectModel, IMessage, IParse
	{
		private byte dc;

		[DispId(50)]
		public byte Device
		{
			get
			{
				return dc;
			}
			internal set
			{
				dc = value;
			}
		}


		[DispId(51)]
		public new byte[] FieldINFO
		{
			get
			{
				return base.FieldINFO;
			}
			set
			{
				base.FieldINFO = value;
				if ((value != null && value.Length >= 4) == true)
				{
					Device = FieldINFO[0];
					byte[] data = new byte[2];
					data[1] = FieldINFO[1];
					data[0] = FieldINFO[2];
					ModObj = BitConverter.ToInt16(data,0);
					BrandLine = FieldINFO[3];
				}
			}
		}

		public ExecuteObjectModelEx()
		{
			FieldFT = 0x7d;
			byte[] newfc = new byte[1];
			newfc[0] = 0x80;
			FieldFC = newfc;
			byte[] newpd = new byte[1];
			newpd[0] = 4;
			FieldPD = newpd;
			byte[] info = new byte[4];
			base.FieldINFO = info;
		}


		public ExecuteObjectModelEx(byte device,ushort modObj,byte brandLine)
			: this()
		{
			Init(device,(short)modObj,brandLine);
		}

		[DispId(52)]
		public void Init(byte device,short modObj,byte brandLine)
		{
			byte[] newfc = new byte[1];
			newfc[0] = 0x80;
			FieldFC = newfc;
			byte[] newpd = new byte[1];
			newpd[0] = 4;
			FieldPD = newpd;
			byte[] info=new byte[4];
			info[0] = device;
			info[1]=(byte) (((ushort) modObj) >> 8);
			info[2] = (byte)(ushort) modObj;
			info[3] = brandLine;
			base.FieldINFO = info;

			this.Device = device;
			this.ModObj = modObj;
			this.BrandLine = brandLine;
		}


		[DispId(53)]
		public new string ToString()
		{
			return "ExecuteObjectModelEx";
		}

		[DispId(54)]
		public new IMessage Clone()
		{
			ExecuteObjectModelEx final = new ExecuteObjectModelEx();

			byte[] newfc = null;

			if (FieldPD != null)
			{
				newfc = new byte[FieldPD.Length];
				for (int index = 0;index < FieldPD.Length;index++) newfc[index] = FieldPD[index];
			}
			final.FieldPD = newfc;

			byte[] newdata = null;

			if (FieldINFO != null)
			{
				newdata = new byte[FieldINFO.Length];
				for (int index = 0;index < FieldINFO.Length;index++) newdata[index] = FieldINFO[index];
			}
			final.FieldINFO = newdata;
			
			return final;
		}
	}



	/// <summary>
	/// Base for the amplifier-address messages: a 16-bit address carried in a two-byte INFO, high
	/// byte first. Subclasses set FC to {0xf0, 0x07} and fix FT and PD.
	/// </summary>
	[Guid("F0274FF3-B534-4877-AD86-108DBEC3D352")]
	public class SetAmplifierAddress : Message, IMessage, IParse
	{

		/// <summary>
		/// Public field, so it can change without INFO being rebuilt; Init or InitAsk re-encodes
		/// it.
		/// </summary>
		[DispId(40)]
		public ushort Command_Address;

		/// <summary>
		/// Decodes the first two bytes as a big-endian address: {0x01, 0x2C} gives 300. A null
		/// array or one shorter than two bytes leaves Command_Address unchanged.
		/// </summary>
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
				if (value != null && value.Length >= 2)
				{
					byte[] x = new byte[2];
					x[1] = value[0];
					x[0] = value[1];
					Command_Address = BitConverter.ToUInt16(x, 0);
				}
			}
		}

		public SetAmplifierAddress()
		{
		}
		/// <summary>
		/// Copies the framing fields from another message. INFO goes through the decoding setter
		/// above, and that is how the copy gets its Command_Address.
		/// </summary>
		protected SetAmplifierAddress(SetAmplifierAddress saa)
		{
			FieldFT = saa.FieldFT;
			FieldFC = saa.FieldFC;
			FieldPD = saa.FieldPD;
			FieldINFO = saa.FieldINFO;
			FieldFCS = saa.FieldFCS;
		}

		[DispId(50)]
		public void Init(ushort command_address)
		{
			Command_Address = command_address;
			UpdateFieldINFO();
		}
		/// <summary>
		/// Regenerates INFO and the checksum from the current address and FieldFT, without changing
		/// the address.
		/// </summary>
		[DispId(51)]
		public void InitAsk()
		{
			UpdateFieldINFO();
		}

		[DispId(53)]
		public new IMessage Clone()
		{
			return new SetAmplifierAddress(this);
		}

		[DispId(54)]
		public new string ToString()
		{
			return "SetAmplifierAddress";
		}


		/// <summary>
		/// For FieldFT 0x7e INFO is cleared to null; for any other type the address is written high
		/// byte first, bypassing the setter because Command_Address already holds the value.
		/// CalculateFCS runs last, so it sees the INFO just written.
		/// </summary>
		protected void UpdateFieldINFO()
		{
			if (FieldFT == 0x7e)
			{
				base.FieldINFO = null;
			}
			else
			{
				base.FieldINFO = new byte[2];
				base.FieldINFO[0] = (byte)(Command_Address >> 8);
				base.FieldINFO[1] = (byte)Command_Address;
			}
			CalculateFCS();
		}
	}


	/// <summary>
	/// Ask form with FT 0x7e and a zero PD byte; UpdateFieldINFO leaves its INFO null.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("A04F3606-8056-449d-A01F-01687D2A1B02")]
	public class AskSetAmplifierAddress : SetAmplifierAddress, IMessage, IParse
	{
		public AskSetAmplifierAddress()
		{
			FieldFT = 0x7e;
			FieldFC = new byte[2];
			FieldFC[0] = 0xf0;
			FieldFC[1] = 0x07;
			byte[] newpd = new byte[1];
			FieldPD = newpd;
		}

		/// <summary>
		/// Returns a fresh default instance; nothing from this object, Command_Address included, is
		/// carried over.
		/// </summary>
		[DispId(60)]
		public new IMessage Clone()
		{
			return new AskSetAmplifierAddress();
		}

		[DispId(61)]
		public new string ToString()
		{
			return "AskSetAmplifierAddress";
		}
	}


	/// <summary>
	/// Response form with FT 0x7f and PD 2, which matches the two-byte address INFO.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("22ACDE3B-5410-4864-85FB-5470C5079319")]
	public class ResponseSetAmplifierAddress : SetAmplifierAddress, IMessage, IParse
	{
		public ResponseSetAmplifierAddress()
		{
			FieldFT = 0x7f;
			FieldFC = new byte[2];
			FieldFC[0] = 0xf0;
			FieldFC[1] = 0x07;
			byte[] newpd = new byte[1];
			newpd[0] = 0x02;
			FieldPD = newpd;
		}

		/// <summary>
		/// Does not chain to the default constructor, so it repeats that framing before Init
		/// encodes the address.
		/// </summary>
		public ResponseSetAmplifierAddress(ushort command_address)
		{
			FieldFT = 0x7f;
			FieldFC = new byte[2];
			FieldFC[0] = 0xf0;
			FieldFC[1] = 0x07;
			byte[] newpd = new byte[1];
			newpd[0] = 0x02;
			FieldPD = newpd;
			Init(command_address);
		}
		private ResponseSetAmplifierAddress(SetAmplifierAddress saa)
			: base(saa)
		{
		}

		/// <summary>
		/// Rebuilds the copy from Command_Address alone, so its INFO and checksum are regenerated
		/// rather than copied.
		/// </summary>
		[DispId(60)]
		public new IMessage Clone()
		{
			return new ResponseSetAmplifierAddress(Command_Address);
		}

		[DispId(61)]
		public new string ToString()
		{
			return "ResponseSetAmplifierAddress";
		}
	}


	/// <summary>
	/// Execute form with FT 0x7d and the same FC and PD as the response form.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("1EBA39D6-F9CB-4181-ABCD-8B56E42BE4A7")]
	public class ExecuteSetAmplifierAddress : SetAmplifierAddress, IMessage, IParse
	{
		public ExecuteSetAmplifierAddress()
		{
			FieldFT = 0x7D;
			FieldFC = new byte[2];
			FieldFC[0] = 0xf0;
			FieldFC[1] = 0x07;
			byte[] newpd = new byte[1];
			newpd[0] = 0x02;
			FieldPD = newpd;
		}

		public ExecuteSetAmplifierAddress(ushort command_address)
		{
			FieldFT = 0x7d;
			FieldFC = new byte[2];
			FieldFC[0] = 0xf0;
			FieldFC[1] = 0x07;
			byte[] newpd = new byte[1];
			newpd[0] = 0x02;
			FieldPD = newpd;
			Init(command_address);
		}
		private ExecuteSetAmplifierAddress(SetAmplifierAddress saa)
			: base(saa)
		{
		}

		[DispId(60)]
		public new IMessage Clone()
		{
			return new ExecuteSetAmplifierAddress(Command_Address);
		}

		[DispId(61)]
		public new string ToString()
		{
			return "ExecuteSetAmplifierAddress";
		}
	}


	/// <summary>
	/// Base for the default-language messages, whose INFO is a single group-code byte.
	/// </summary>
	[Guid("58F27DCA-6097-47e3-AFC7-8F65D4513585")]
	public class DefaultLanguage : Message, IMessage, IParse
	{

		private byte dd;

		public DefaultLanguage()
		{

		}

		[DispId(40)]
		public byte DefaultLanguageInsideGroupCode
		{
			get
			{
				return dd;
			}
			internal set
			{
				dd = value;
			}
		}


		/// <summary>
		/// Decodes byte 0 into DefaultLanguageInsideGroupCode when the payload is non-empty; a null
		/// or empty array leaves the code unchanged.
		/// </summary>
		[DispId(41)]
		public new byte[] FieldINFO
		{
			get
			{
				return base.FieldINFO;
			}
			set
			{
				base.FieldINFO = value;
				if ((value != null && value.Length > 0) == true)
				{
					DefaultLanguageInsideGroupCode = FieldINFO[0];
				}
			}
		}

		[DispId(42)]
		public new string ToString()
		{
			return "DefaultLanguage";
		}


		/// <summary>
		/// Only PD and INFO are copied, into new arrays; FT and FC are not carried over.
		/// </summary>
		[DispId(43)]
		public new IMessage Clone()
		{
			DefaultLanguage final = new DefaultLanguage();
			
			byte[] newpd = null;
			if (FieldPD != null)
			{
				newpd = new byte[FieldPD.Length];
				for (int index = 0;index < FieldPD.Length;index++) newpd[index] = FieldPD[index];
			}
			final.FieldPD = newpd;

			byte[] newdata = null;
			if (FieldINFO != null)
			{
				newdata = new byte[FieldINFO.Length];
				for (int index = 0;index < FieldINFO.Length;index++) newdata[index] = FieldINFO[index];
			}
			final.FieldINFO = newdata;

			return final;
		}
	}

	/// <summary>
	/// Ask form with FT 0x7e, FC 99 and PD 0, and no INFO set.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("7FC7D38E-4C1E-40c3-9FEA-3B550F7E140A")]
	public class AskDefaultLanguage : DefaultLanguage, IMessage, IParse
	{

		public AskDefaultLanguage()
		{
			FieldFT = 0x7e;
			byte[] newsc = new byte[1];
			newsc[0] = 99;
			FieldFC = newsc;
			byte[] newpd = new byte[1];
			newpd[0] = 0;
			FieldPD = newpd;
		}

		[DispId(50)]
		public new string ToString()
		{
			return "AskDefaultLanguage";
		}

		[DispId(51)]
		public new IMessage Clone()
		{
			AskDefaultLanguage final = new AskDefaultLanguage();
			
			byte[] newfc = null;
			if (FieldPD != null)
			{
				newfc = new byte[FieldPD.Length];
				for (int index = 0;index < FieldPD.Length;index++) newfc[index] = FieldPD[index];
			}
			final.FieldPD = newfc;

			byte[] newdata = null;
			if (FieldINFO != null)
			{
				newdata = new byte[FieldINFO.Length];
				for (int index = 0;index < FieldINFO.Length;index++) newdata[index] = FieldINFO[index];
			}
			final.FieldINFO = newdata;
			
			return final;
		}
	}

	/// <summary>
	/// Response form with FT 0x7f, FC 0x63 (the same value as the Ask form's 99) and PD 1.
	/// </summary>
	[Guid("993FE315-C0D7-41c8-A129-E3DBE2DBBB7C")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ResponseDefaultLanguage : DefaultLanguage, IMessage, IParse
	{

		public ResponseDefaultLanguage()
		{
			FieldFT = 0x7f;
			FieldFT = 0x7f;
			byte[] newfc = new byte[1];
			newfc[0] = 0x63;
			FieldFC = newfc;
			byte[] newpd = new byte[1];
			newpd[0] = 1;
			FieldPD = newpd;
			byte[] info = new byte[1];
			// Resolves to the DefaultLanguage setter, so the code is decoded as 0 from the
			// zero-filled byte.
			FieldINFO = info;
		}


		public ResponseDefaultLanguage(byte defaultLanguageInsideGroupCode)
			: this()
		{
			Init(defaultLanguageInsideGroupCode);
		}

		/// <summary>
		/// The setter already decodes the code from the new one-byte INFO, and the following line
		/// assigns it again directly.
		/// </summary>
		[DispId(50)]
		public void Init(byte defaultLanguageInsideGroupCode)
		{
            byte[] info = new byte[1];
            info[0] = defaultLanguageInsideGroupCode;
            FieldINFO = info;

            DefaultLanguageInsideGroupCode = defaultLanguageInsideGroupCode;
		}


		[DispId(51)]
		public new string ToString()
		{
            return "ResponseDefaultLanguage";
		}

		[DispId(52)]
		public new IMessage Clone()
		{
			ResponseDefaultLanguage final = new ResponseDefaultLanguage();
			
			byte[] newfc = null;
			if (FieldPD != null)
			{
				newfc = new byte[FieldPD.Length];
				for (int index = 0;index < FieldPD.Length;index++) newfc[index] = FieldPD[index];
			}
			final.FieldPD = newfc;

			byte[] newdata = null;
			if (FieldINFO != null)
			{
				newdata = new byte[FieldINFO.Length];
				for (int index = 0;index < FieldINFO.Length;index++) newdata[index] = FieldINFO[index];
			}
			final.FieldINFO = newdata;
			
			return final;
		}
	}
	
	/// <summary>
	/// Execute form with FT 125 (0x7d), FC 99, PD 1 and a one-byte INFO.
	/// </summary>
	[Guid("3E6E9B3F-39CD-4ef3-84C4-0C71D3DCE03A")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ExecuteDefaultLanguage : DefaultLanguage, IMessage, IParse
	{

		public ExecuteDefaultLanguage()
		{
			FieldFT = 125;
			FieldFC = new byte[1];
			FieldFC[0] = 99;
			FieldPD = new byte[1];
			FieldPD[0] = 1;
			FieldINFO = new byte[1];
		}

		public ExecuteDefaultLanguage(byte defaultLanguageInsideGroupCode):this()
		{
			Init(defaultLanguageInsideGroupCode);
		}

		/// <summary>
		/// Writes into the existing INFO array in place. This needs FieldINFO to be non-null and at
		/// least one byte long, as the constructor leaves it; otherwise the line throws. The write
		/// skips the setter, hence the explicit property assignment below.
		/// </summary>
		[DispId(50)]
		public void Init(byte defaultLanguageInsideGroupCode)
		{
			FieldINFO[0] = defaultLanguageInsideGroupCode;

			DefaultLanguageInsideGroupCode = defaultLanguageInsideGroupCode;
		}
		[DispId(51)]
		public new string ToString()
		{
            return "ExecuteDefaultLanguage";
		}

		[DispId(52)]
		public new IMessage Clone()
		{
			ExecuteDefaultLanguage final = new ExecuteDefaultLanguage();
			
			byte[] newfc = null;
			if (FieldPD != null)
			{
				newfc = new byte[FieldPD.Length];
				for (int index = 0;index < FieldPD.Length;index++) newfc[index] = FieldPD[index];
			}
			final.FieldPD = newfc;

			byte[] newdata = null;
			if (FieldINFO != null)
			{
				newdata = new byte[FieldINFO.Length];
				for (int index = 0;index < FieldINFO.Length;index++) newdata[index] = FieldINFO[index];
			}
			final.FieldINFO = newdata;
			
			return final;
		}
	}



	/// <summary>
	/// Base for audio-track messages. INFO holds a big-endian track index, a flags-and-sample-bits
	/// byte, a frequency byte and then the sample bytes.
	/// </summary>
	[Guid("6C8EB475-840F-41aa-BC75-869634953CB4")]
	public class AudioTrack : Message, IMessage, IParse
	{
		private short de;

		private byte df;

		private byte dg;

		/// <summary>
		/// Sample bytes that follow the four-byte header; null until a payload is decoded or Init
		/// runs.
		/// </summary>
		private byte[] dh;

		[DispId(40)]
		public short Index
		{
			get
			{
				return de;
			}
			internal set
			{
				de = value;
			}
		}


		[DispId(41)]
		public byte AudioFlagsAndSampleBits
		{
			get
			{
				return df;
			}
			internal set
			{
				df = value;
			}
		}


		[DispId(42)]
		public byte SampleFrequency
		{
			get
			{
				return dg;
			}
			internal set
			{
				dg = value;
			}
		}


		[DispId(43)]
		public byte[] Samples
		{
			get
			{
				return dh;
			}
			internal set
			{
				dh = value;
			}
		}


		/// <summary>
		/// Payloads of four or more bytes are decoded; a null or shorter payload is stored but
		/// leaves every decoded property unchanged.
		/// </summary>
		[DispId(44)]
		public new byte[] FieldINFO
		{
			get
			{
				return base.FieldINFO;
			}
			set
			{
                base.FieldINFO = value;

                byte[] temp = null;

                if ((value != null && value.Length >= 4) == true)
                {
                    byte[] data = new byte[2];
                    data[1] = FieldINFO[0];
                    data[0] = FieldINFO[1];
                    // Read as unsigned and then reinterpreted, so the bytes {0xFF, 0xFF} give
                    // Index -1.
                    Index = (short)BitConverter.ToUInt16(data, 0);
                    AudioFlagsAndSampleBits = FieldINFO[2];
                    SampleFrequency = FieldINFO[3];
                    // Samples gets a new array with everything after byte 3. {0, 3, 0x10, 0x2C, 7,
                    // 8} gives Index 3 and Samples {7, 8}, and a four-byte payload gives an empty
                    // array.
                    temp = new byte[FieldINFO.Length - 4];
                    for (int index = 4; index < FieldINFO.Length; index++) temp[index - 4] = FieldINFO[index];

                    Samples = temp;

                }
            }
		}

		[DispId(45)]
		public new string ToString()
		{
			return "AudioTrack";
		}


		/// <summary>
		/// INFO is copied through the decoding setter, so the copy's Samples is a fresh array.
		/// </summary>
		[DispId(46)]
		public new IMessage Clone()
		{
			AudioTrack final = new AudioTrack();
			
			byte[] newfc = null;
			if (FieldPD != null)
			{
				newfc = new byte[FieldPD.Length];
				for (int index = 0;index < FieldPD.Length;index++) newfc[index] = FieldPD[index];
			}
			final.FieldPD = newfc;

			byte[] newdata = null;
			if (FieldINFO != null)
			{
				newdata = new byte[FieldINFO.Length];
				for (int index = 0;index < FieldINFO.Length;index++) newdata[index] = FieldINFO[index];
			}
			final.FieldINFO = newdata;
			
			return final;
		}

		public AudioTrack()
		{
		}
	}

	/// <summary>
	/// Ask form with FT 0x7e, FC 116, a zero PD byte and no INFO.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("77E02BE6-1B1B-4ef2-B184-AF256BA52D6D")]
	public class AskAudioTrack : AudioTrack, IMessage, IParse
	{

		public AskAudioTrack()
		{
			FieldFT = 0x7e;
			byte[] newfc = new byte[1];
			newfc[0] = 116;
			FieldFC = newfc;
			byte[] info = new byte[1];
			info[0] = 0;
			FieldPD = info;
		}

		[DispId(50)]
		public new string ToString()
		{
			return "AskAudioTrack";
		}

		[DispId(51)]
		public new IMessage Clone()
		{
			AskAudioTrack final = new AskAudioTrack();

			byte[] newfc = null;
			if (FieldPD != null)
			{
				newfc = new byte[FieldPD.Length];
				for (int index = 0; index < FieldPD.Length; index++) newfc[index] = FieldPD[index];
			}
			final.FieldPD = newfc;

			byte[] newdata = null;
			if (FieldINFO != null)
			{
				newdata = new byte[FieldINFO.Length];
				for (int index = 0; index < FieldINFO.Length; index++) newdata[index] = FieldINFO[index];
			}
			final.FieldINFO = newdata;

			return final;
		}
	}


	/// <summary>
	/// Response form with FT 0x7f and FC 116. Its PD is three bytes: 5, then the INFO length high
	/// byte first.
	/// </summary>
	[Guid("D704352A-7F00-4b76-8ED1-9F685664BDD7")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ResponseAudioTrack : AudioTrack, IMessage, IParse
	{

		public ResponseAudioTrack()
		{
			FieldFT = 0x7f;
			byte[] newfc = new byte[1];
			newfc[0] = 116;
			FieldFC = newfc;
			// The default PD is {5, 0, 0}; Init fills in the length bytes.
			byte[] info = new byte[3];
			info[0] = 5;
			FieldPD = info;
		}

		/// <summary>
		/// Does not chain to the default constructor; Init sets FT, FC, PD and INFO itself.
		/// </summary>
		public ResponseAudioTrack(UInt16 index, Byte audioFlagsAndSampleBits, Byte sampleFrequency, Byte[] samples)
		{
			Init((Int16)index, audioFlagsAndSampleBits, sampleFrequency, ref samples);
		}

		/// <summary>
		/// Init never reassigns samples, so passing it by ref has no effect on the caller's
		/// variable.
		/// </summary>
		[DispId(50)]
		public void Init(Int16 index, Byte audioFlagsAndSampleBits, Byte sampleFrequency, ref byte[] samples)
		{

			// A null samples array counts as zero samples: INFO is then just the four header
			// bytes, and Samples is set to null.
			Int64 length = 0;

			if (samples != null) length = samples.Length;

			// Total INFO length: 10 samples give 14, so PD becomes {5, 0x00, 0x0E}. Only the low
			// 16 bits of this total are stored.
			Int64 final = length + 4;

			FieldFT = 0x7f;
			byte[] newfc = new byte[1];
			newfc[0] = 116;
			FieldFC = newfc;
			byte[] newpd = new byte[3];
			newpd[0] = 5;
			newpd[1] = (byte)(final >> 8);
			newpd[2] = (byte)(final);
			FieldPD = newpd;
			byte[] info = new Byte[4 + length];
			info[0] = (byte)(index >> 8);
			info[1] = (byte)(index);
			info[2] = audioFlagsAndSampleBits;
			info[3] = sampleFrequency;

			for (int x = 0; x < length; x++)
			{
				info[4+x] = samples[x];
			}
			// Written to base.FieldINFO so that decoding is skipped, because the properties are
			// set directly below.
			base.FieldINFO = info;
    
			Index = index;
			AudioFlagsAndSampleBits = audioFlagsAndSampleBits;
			SampleFrequency = sampleFrequency;
            // Samples keeps the caller's array itself, while INFO holds its own copy of the bytes.
            // Later changes to the caller's array therefore show in Samples but not in INFO.
            Samples = samples;
		}


		/// <summary>
		/// Repeats the AudioTrack decoding so that assignments through a ResponseAudioTrack
		/// reference, including the one in Clone, also decode.
		/// </summary>
		[DispId(51)]
		public new byte[] FieldINFO
		{
			get
			{
				return base.FieldINFO;
			}            
			set
			{
                base.FieldINFO = value;


                byte[] temp = null;

                if ((value != null && value.Length >= 4) == true)
                {
                    byte[] data = new byte[2];
                    data[1] = FieldINFO[0];
                    data[0] = FieldINFO[1];
                    Index = (short)BitConverter.ToUInt16(data, 0);
                    AudioFlagsAndSampleBits = FieldINFO[2];
                    SampleFrequency = FieldINFO[3];
                    temp = new byte[FieldINFO.Length - 4];
                    for (int index = 4; index < FieldINFO.Length; index++) temp[index - 4] = FieldINFO[index];

                    Samples = temp;

                }

				
			}
		}


		[DispId(52)]
		public new string ToString()
		{
			return "ResponseAudioTrack";
		}

		/// <summary>
		/// The copied PD brings back the length bytes that the default constructor leaves at zero.
		/// </summary>
		[DispId(53)]
		public new IMessage Clone()
		{
			ResponseAudioTrack final = new ResponseAudioTrack();
			
			byte[] newfc = null;
			if (FieldPD != null)
			{
				newfc = new byte[FieldPD.Length];
				for (int index = 0;index < FieldPD.Length;index++) newfc[index] = FieldPD[index];
			}
			final.FieldPD = newfc;
			
			byte[] newdata = null;
			if (FieldINFO != null)
			{
				newdata = new byte[FieldINFO.Length];
				for (int index = 0;index < FieldINFO.Length;index++) newdata[index] = FieldINFO[index];
			}
			final.FieldINFO = newdata;
			
			return final;
		}
	}
}
