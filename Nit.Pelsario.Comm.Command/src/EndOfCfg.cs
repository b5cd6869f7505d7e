/*
 * Defines the end-of-configuration message and two execute forms of it. Each form presets FT, FC
 * and PD in its constructor, and the Ex form also carries an INFO field whose default is a single
 * zero byte. The Clone methods build a fresh instance, letting the constructor supply FT and FC,
 * then copy PD and INFO over it. The new ToString methods hide Message.ToString, so a call through
 * a Message or object reference still returns "Message".
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("97C6D481-EA33-4252-BD23-930C7889ABD6")]
	public class EndOfCfg : Message, IMessage, IParse
    {
		[DispId(40)]
		new public string ToString()
		{
			return "EndOfCfg";
		}

		[DispId(41)]
		public override IMessage Clone()
		{
			// A plain EndOfCfg has no constructor presets, so its clone keeps FT 0 and a null FC
			// whatever the source held.
			EndOfCfg p = new EndOfCfg();
			byte[] pdval = null;
			int index;
			if (this.FieldPD != null)
			{
				pdval = new byte[this.FieldPD.Length];
				for (index = 0; index < this.FieldPD.Length; index++)
					pdval[index] = this.FieldPD[index];
			}
			p.FieldPD = pdval;
			byte[] infoval = null;
			if (this.FieldINFO != null)
			{
				infoval = new byte[this.FieldINFO.Length];
				for (index = 0; index < this.FieldINFO.Length; index++)
					infoval[index] = this.FieldINFO[index];
			}
			p.FieldINFO = infoval;
			return p;
		}
    }

	[Guid("0BC9AD91-74AD-4fe9-A514-A2E84CFD1471")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ExecuteEndOfCfg : EndOfCfg, IMessage, IParse
    {
    	/// <summary>
    	/// Each setter recomputes the FCS, and after PD is set it is 5 and 10.
    	/// </summary>
    	public ExecuteEndOfCfg()
		{
			this.FieldFT = Message.EXECUTE;
			byte[] fc = { 0x04 };
			this.FieldFC = fc;
			byte[] pd = { 0x00 };
			this.FieldPD = pd;
		}

		[DispId(50)]
		new public string ToString()
		{
			return "ExecuteEndOfCfg";
		}

		[DispId(51)]
		public override IMessage Clone()
		{
			ExecuteEndOfCfg p = new ExecuteEndOfCfg();
			byte[] pdval = null;
			int index;
			if (this.FieldPD != null)
			{
				pdval = new byte[this.FieldPD.Length];
				for (index = 0; index < this.FieldPD.Length; index++)
					pdval[index] = this.FieldPD[index];
			}
			p.FieldPD = pdval;
			byte[] infoval = null;
			if (this.FieldINFO != null)
			{
				infoval = new byte[this.FieldINFO.Length];
				for (index = 0; index < this.FieldINFO.Length; index++)
					infoval[index] = this.FieldINFO[index];
			}
			p.FieldINFO = infoval;
			return p;
		}
    }

	[Guid("F3D27BC1-3B95-4a7b-B803-C4F4DD6FBE27")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ExecuteEndOfCfgEx : EndOfCfg, IMessage, IParse
	{
		/// <summary>
		/// With FC 4, PD 1 and INFO 0, the final FCS is 6 and 17.
		/// </summary>
		public ExecuteEndOfCfgEx()
		{
			this.FieldFT = Message.EXECUTE;
			byte[] fc = { 0x04 };
			this.FieldFC = fc;
			byte[] pd = { 0x01 };
			this.FieldPD = pd;
			byte[] info = { 0x00 };
			this.FieldINFO = info;
		}

		/// <summary>
		/// this() runs first and sets the default INFO, which Init then replaces, recomputing the
		/// FCS.
		/// </summary>
		public ExecuteEndOfCfgEx(byte[] info)
			: this()
		{
			this.Init(ref info);
        }

		[DispId(50)]
		new public byte[] FieldINFO 
		{
			get
			{
				return base.FieldINFO;
			}
			set
			{
				base.FieldINFO = value;
			}
		}

		/// <summary>
		/// The caller's array is stored as is, without a copy, so later edits to it change INFO
		/// without updating the FCS. The ref parameter is never reassigned.
		/// </summary>
		[DispId(51)]
		public void Init(ref byte[] info)
		{
			base.FieldINFO = info;
		}

		[DispId(52)]
		new public string ToString()
		{
			return "ExecuteEndOfCfgEx";
		}

		[DispId(53)]
		public override IMessage Clone()
		{
			ExecuteEndOfCfgEx p = new ExecuteEndOfCfgEx();
			byte[] pdval = null;
			int index;
			if (this.FieldPD != null)
			{
				pdval = new byte[this.FieldPD.Length];
				for (index = 0; index < this.FieldPD.Length; index++)
					pdval[index] = this.FieldPD[index];
			}
			p.FieldPD = pdval;
			byte[] infoval = null;
			if (this.FieldINFO != null)
			{
				infoval = new byte[this.FieldINFO.Length];
				for (index = 0; index < this.FieldINFO.Length; index++)
					infoval[index] = this.FieldINFO[index];
			}
			// A null source INFO replaces the constructor's default one-byte INFO with null.
			p.FieldINFO = infoval;
			return p;
		}
    }
}
