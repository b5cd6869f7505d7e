/*
 * Defines the connection-test message and its execute form, which presets FT to EXECUTE, FC to
 * 0x08 and PD to 0x00. Clone creates a new instance of the same class, keeps its constructor's FT
 * and FC, and copies PD and INFO as fresh arrays, letting the setters recompute the FCS. The new
 * ToString hides Message.ToString, which is still used through base-typed references.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("6D3960B2-5A69-43b4-81BD-FAC7178CC140")]
	public class TryConnection : Message, Nit.Pelsario.Comm.Command.IMessage, IParse
	{
		[DispId(40)]
		new public string ToString()
		{
			return "TryConnection";
		}

		[DispId(41)]
		public override IMessage Clone()
		{
			// A plain TryConnection clone ends with FT 0 and a null FC.
			TryConnection p = new TryConnection();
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

	[Guid("F530CD24-6C16-4fe3-BA5A-321273C74CDC")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ExecuteTryConnection : TryConnection, IMessage, IParse
	{
    	/// <summary>
    	/// With FT 125, FC 8 and PD 0, the FCS becomes 9 and 18.
    	/// </summary>
    	public ExecuteTryConnection()
		{
			this.FieldFT = Message.EXECUTE;
			byte[] fc = { 0x08 };
			this.FieldFC = fc;
			byte[] pd = { 0x00 };
			this.FieldPD = pd;
		}


		[DispId(50)]
		new public string ToString()
		{
			return "ExecuteTryConnection";
		}

		[DispId(51)]
		public override IMessage  Clone()
		{
 			// A null PD or INFO in the source replaces the constructor's value with null.
 			ExecuteTryConnection p = new ExecuteTryConnection();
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
}
