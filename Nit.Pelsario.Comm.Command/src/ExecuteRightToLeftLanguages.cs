/*
 * Builds the Execute form of the right-to-left languages message with function code 124. Each
 * constructor taking one to four group codes sets PD to that count and then calls the matching
 * Init_n, which copies the codes into INFO. The default constructor sets PD 4 with no INFO. Clone
 * goes through a private copy constructor.
 */
using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.Comm;

namespace Nit.Pelsario.Comm.Command
{
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("0C5FF38D-551F-48de-B17B-804F1F8B7E8E")]
	public class ExecuteRightToLeftLanguages : RightToLeftLanguages,IMessage,IParse
	{
		#region Constructors

		public ExecuteRightToLeftLanguages()
		{
			FieldFT = MessageType.Execute;
			FieldFC=new byte[]{124};
			FieldPD=new byte[]{0x04};
		}
		public ExecuteRightToLeftLanguages(byte group_code_1)
		{
			FieldFT = MessageType.Execute;
			FieldFC=new byte[]{124};
			FieldPD=new byte[]{0x01};

			// FieldFT must already be Execute at this point, because UpdateFieldINFO, reached
			// through Init_1, nulls INFO for AskInformation; code 3 here yields INFO {3}.
			Init_1(group_code_1);
		}

		public ExecuteRightToLeftLanguages(byte group_code_1, byte group_code_2)
		{
			FieldFT = MessageType.Execute;
			FieldFC=new byte[]{124};
			FieldPD=new byte[]{0x02}; 

			Init_2(group_code_1, group_code_2);
		}
		public ExecuteRightToLeftLanguages(byte group_code_1, byte group_code_2, byte group_code_3)
		{
			FieldFT = MessageType.Execute;
			FieldFC=new byte[]{124};
			FieldPD=new byte[]{0x03};

			Init_3(group_code_1, group_code_2, group_code_3);
		}
		public ExecuteRightToLeftLanguages(byte group_code_1, byte group_code_2, byte group_code_3, byte group_code_4)
		{
			FieldFT = MessageType.Execute;
			FieldFC=new byte[]{124};
			FieldPD=new byte[]{0x04};

			Init_4(group_code_1, group_code_2, group_code_3, group_code_4);
		}
		/// <summary>
		/// Used only by Clone; the base copy constructor takes every field from the source message.
		/// </summary>
		private ExecuteRightToLeftLanguages(RightToLeftLanguages rtl) : base(rtl)
		{}
		#endregion
		#region  Public_Methods

		[DispId(60)]
		public new IMessage Clone()
		{
			return new ExecuteRightToLeftLanguages(this); 
		}

		[DispId(61)]
		public new string ToString()
		{
			return "ExecuteRightToLeftLanguages";
		}
		#endregion

		#region Stubs
		#endregion
	}
}
