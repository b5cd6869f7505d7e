/*
 * Builds the request form of the right-to-left languages message. The constructor fixes the
 * AskInformation frame type, function code 124 and a single zero PD byte.
 */
using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.Comm;

namespace Nit.Pelsario.Comm.Command
{
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("84555F2E-E66A-4a67-B0EC-CD3EDAEDACA8")]
	public class AskRightToLeftLanguages : RightToLeftLanguages,IMessage,IParse
	{
		#region Constructors
		public AskRightToLeftLanguages()
		{
			FieldFT = MessageType.AskInformation;
			FieldFC=new byte[]{124};
			FieldPD=new byte[]{0x00};
		}
		#endregion

		#region  Public_Methods
		[DispId(60)]
		public new IMessage Clone()
		{
			// Returns a fresh default instance, so the copy carries the FT, FC and PD values set
			// by the constructor.
			return new AskRightToLeftLanguages(); 
		}

		[DispId(61)]
		public new string ToString()
		{
			return "AskRightToLeftLanguages";
		}

		#endregion		
		#region Stubs

		#endregion
	}
}
