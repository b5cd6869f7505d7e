/*
 * Holds the group codes of the right-to-left languages messages in ProgrInsideGroupCode and
 * mirrors them into INFO. The Init_n methods store one to four codes and call UpdateFieldINFO,
 * which fills INFO unless the frame type is AskInformation and then calls CalculateFCS. Assigning
 * FieldINFO copies the bytes back into ProgrInsideGroupCode. Subclasses set FT before calling
 * Init_n.
 */
using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.Comm;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("1BFD95BA-8737-4340-B6ED-050CF784F5CA")]
	public class RightToLeftLanguages : Message, IMessage, IParse
	{
		
		#region Public_Data
		[DispId(40)]
		public byte[] ProgrInsideGroupCode;
		#endregion
		#region  Public_Properties
		[DispId(49)]
		public override byte[] FieldINFO
		{ 
			get { return base.FieldINFO; }
			set
			{
				base.FieldINFO = value;
				
				// A null or empty array is stored, but ProgrInsideGroupCode keeps its old codes;
				// otherwise it gets its own copy.
				if ((value!=null)&&(value.Length >= 1))
				{
					ProgrInsideGroupCode = new byte[value.Length];
					for(int i = 0; i < value.Length; i++)
						ProgrInsideGroupCode[i] = value[i];
				}
			}
		}
		#endregion
		#region Constructors

		public RightToLeftLanguages()
		{}

		/// <summary>
		/// FieldINFO passes through the override, so ProgrInsideGroupCode is rebuilt from the
		/// source INFO; FCS is copied, not recomputed.
		/// </summary>
		protected RightToLeftLanguages(RightToLeftLanguages rtl)
		{
			FieldFT  =  rtl.FieldFT;
			FieldFC  =  rtl.FieldFC;
			FieldPD  =  rtl.FieldPD;
			FieldINFO =  rtl.FieldINFO;
			FieldFCS =  rtl.FieldFCS;
		}
		#endregion
		#region Public_Methods

		[DispId(50)]	
		public void Init_1(byte group_code_1)
		{
			ProgrInsideGroupCode = new byte[1];
			ProgrInsideGroupCode[0] = group_code_1;

			UpdateFieldINFO(1);
		
		}
		[DispId(51)]
		public void Init_2(byte group_code_1, byte group_code_2)
		{
			ProgrInsideGroupCode = new byte[2];
			ProgrInsideGroupCode[0] = group_code_1;	
			ProgrInsideGroupCode[1] = group_code_2;

			UpdateFieldINFO(2);
		}
		[DispId(52)]
		public void Init_3(byte group_code_1, byte group_code_2, byte group_code_3)
		{
			ProgrInsideGroupCode = new byte[3];
			ProgrInsideGroupCode[0] = group_code_1;	
			ProgrInsideGroupCode[1] = group_code_2;
			ProgrInsideGroupCode[2] = group_code_3;

			UpdateFieldINFO(3);
		}
		[DispId(53)]
		public void Init_4(byte group_code_1, byte group_code_2, byte group_code_3, byte group_code_4)
		{
			ProgrInsideGroupCode = new byte[4];
			ProgrInsideGroupCode[0] = group_code_1;	
			ProgrInsideGroupCode[1] = group_code_2;
			ProgrInsideGroupCode[2] = group_code_3;
			ProgrInsideGroupCode[3] = group_code_4;

			UpdateFieldINFO(4);
		}

		[DispId(54)]
		public void InitAsk()
		{
			// With a count of 0, INFO becomes null for AskInformation and an empty array
			// otherwise.
			UpdateFieldINFO(0);
		}

		[DispId(55)]
		public new IMessage Clone()
		{
			return new RightToLeftLanguages(this);
		}
	
		[DispId(56)]
		public new string ToString()
		{
			return "RightToLeftLanguages";
		}

		/// <summary>
		/// Writes base.FieldINFO so the override does not copy the codes again. n_gl must not
		/// exceed the length of ProgrInsideGroupCode, or the loop throws IndexOutOfRangeException.
		/// Init_2(3, 7) gives INFO {3, 7} on an Execute message and null on AskInformation.
		/// </summary>
		protected void UpdateFieldINFO(int n_gl)
		{
			if(FieldFT == MessageType.AskInformation)
				base.FieldINFO = null;
			else
			{
				base.FieldINFO = new byte[n_gl];
				for(int i = 0; i < n_gl; i++)
					base.FieldINFO[i] = ProgrInsideGroupCode[i];
			}
			
			CalculateFCS();
		}

		#endregion
		#region Stubs

		#endregion
	}
}
