/*
 * Builds the request for a textual message selected by a 16-bit index. Init sets the frame type,
 * the function code and a one-byte PD, encodes the index as a two-byte INFO and also stores it in
 * Index. The indexed constructor runs the parameterless one first and then Init. Clone creates a
 * fresh instance and copies the PD and INFO bytes into it.
 */
using System;
using Nit.Pelsario.ByteArrayEditor;

namespace Nit.Pelsario.Comm.Command
{
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Runtime.InteropServices.Guid("0D4F62A0-9F27-4ee7-8360-05E9D9C7A982")]
    public class AskTextualMessageEx
        : TextualMessage, IMessage, IParse
    {
        public AskTextualMessageEx()
        {
            FieldFT = (byte)FTCMDEx.PrintFT;
            FieldFC = new byte[]{(byte)FCCMDEx.TEXTUALMESSAGEFC};
            FieldPD = new byte[] {(byte)TypeParEx.MSGASKTEXT};
        }

        public AskTextualMessageEx(Int16 index) : this()
        {
            Init(index);
        }

        [System.Runtime.InteropServices.DispId(52)]
        public void Init(Int16 index)
        {
            FieldFT = (byte)FTCMDEx.PrintFT;
            FieldFC = new byte[] { (byte)FCCMDEx.TEXTUALMESSAGEFC };
            FieldPD = new byte[] { (byte)TypeParEx.MSGASKTEXT };

            // Encodes the index big-endian, high byte first. Index 300 (0x012C) gives {0x01,
            // 0x2C}. Index -1 gives {0xFF, 0xFF}, because >> on a negative Int16 sign-extends and
            // the byte cast keeps the low 8 bits.
            byte[] newFieldINFO = new byte[2] { (byte)(index >> 8), (byte)index };
            FieldINFO = newFieldINFO;
            Index = index;
        }

        [System.Runtime.InteropServices.DispId(50)]
        public new String ToString()
        {
            return "AskTextualMessageEx";
        }

        [System.Runtime.InteropServices.DispId(51)]
        public new IMessage Clone()
        {
            AskTextualMessageEx retVal = new AskTextualMessageEx();

            byte[] newFieldPD = null;

            if (FieldPD != null)
            {
                newFieldPD = new byte[FieldPD.Length];

                for (int i = 0; i < FieldPD.Length; i++)
                {
                    newFieldPD[i] = FieldPD[i];
                }
            }

            // A null PD on the source replaces the constructor's one-byte default in the copy.
            retVal.FieldPD = newFieldPD;

            byte[] newFieldINFO = null;

            if (FieldINFO != null)
            {
                newFieldINFO = new byte[FieldINFO.Length];

                for (int i = 0; i < FieldINFO.Length; i++)
                {
                    newFieldINFO[i] = FieldINFO[i];
                }
            }

            retVal.FieldINFO = newFieldINFO;

            return retVal;
        }

    }
}
