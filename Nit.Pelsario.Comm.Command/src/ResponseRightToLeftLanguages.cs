/*
 * Builds the Response form of the right-to-left languages message with function code 124. The
 * constructors taking one to four group codes set PD to that count, then call the matching Init_n
 * to place the codes in INFO. The parameterless constructor sets PD 4 and leaves INFO unset. Clone
 * relies on a private copy constructor.
 */
using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.Comm;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("EF1252DB-85B1-4e43-B0FA-B9F9B95A89CC")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ResponseRightToLeftLanguages : RightToLeftLanguages,IMessage,IParse
	{
		#region Constructors
		public ResponseRightToLeftLanguages()
		{
			FieldFT = MessageType.Response;
			FieldFC=new byte[]{124};
			FieldPD=new byte[]{0x04};
		}

		public ResponseRightToLeftLanguages(byte group_code_1)
		{
			FieldFT = MessageType.Response;
			FieldFC=new byte[]{124};
			FieldPD=new byte[]{0x01};

			// FieldFT is set to Response first, because UpdateFieldINFO clears INFO only for
			// AskInformation; a single code of 5 gives INFO {5}.
			Init_1(group_code_1);
		}

		public ResponseRightToLeftLanguages(byte group_code_1, byte group_code_2)
		{
			FieldFT = MessageType.Response;
			FieldFC=new byte[]{124};
			FieldPD=new byte[]{0x02}; 

			Init_2(group_code_1, group_code_2);
		}
		public ResponseRightToLeftLanguages(byte group_code_1, byte group_code_2, byte group_code_3)
		{
			FieldFT = MessageType.Response;
			FieldFC=new byte[]{124};
			FieldPD=new byte[]{0x03};

			Init_3(group_code_1, group_code_2, group_code_3);
		}
		public ResponseRightToLeftLanguages(byte group_code_1, byte group_code_2, byte group_code_3, byte group_code_4)
		{
			FieldFT = MessageType.Response;
			FieldFC=new byte[]{124};
			FieldPD=new byte[]{0x04};

			Init_4(group_code_1, group_code_2, group_code_3, group_code_4);
		}
		/// <summary>
		/// Serves Clone; the base constructor assigns FT, FC, PD, INFO and FCS from the source.
		/// </summary>
		private ResponseRightToLeftLanguages(RightToLeftLanguages rtl) : base(rtl)
		{}
		#endregion
		
		#region  Public_Methods
		[DispId(60)]
		public new IMessage Clone()
		{
			return new ResponseRightToLeftLanguages(this); 
		}

		[DispId(61)]
		public new string ToString()
		{
			return "ResponseRightToLeftLanguages";
		}

		#endregion
		#region Stubs
		#endregion
	}
}
