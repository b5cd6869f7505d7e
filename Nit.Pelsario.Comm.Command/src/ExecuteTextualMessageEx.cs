/*
 * Builds the extended execute response for a textual message. Its INFO layout is [index high,
 * index low, language index, character length, text...], and its PD is its own type byte followed
 * by a big-endian length. Init fills PD and INFO from the fields. The FieldINFO setter decodes an
 * assigned INFO into Index, LanguageIndex, MsgCharLength and Text but, unlike Init, leaves PD
 * untouched. Clone creates an instance whose PD length is zero, then copies PD and INFO into it.
 */
using System;
using Nit.Pelsario.ByteArrayEditor;

namespace Nit.Pelsario.Comm.Command
{
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Runtime.InteropServices.Guid("A767CBF0-DD0F-4054-AD0A-68BD8C2304D5")]
    public class ExecuteTextualMessageEx
        : TextualMessage, IMessage, IParse
    {
        public ExecuteTextualMessageEx()
        {
            FieldFT = (byte)FTResEx.ExecuteFT;
            FieldFC = new byte[] { (byte)FCResEx.TEXTUALMESSAGEFC };
            // The default PD reports a length of zero until Init rewrites it.
            FieldPD = new byte[] { (byte)TypeParEx.MSGRESPTEXTEX, 0, 0 };
        }

        [System.Runtime.InteropServices.DispId(50)]
        public void Init(Int16 index, byte languageIndex, byte msgCharLength, ref byte[] text)
        {
            // A null text counts as empty, giving a four-byte INFO and a PD length of 4.
            long textLength = 0;

            if (text != null)
                textLength = text.Length;

            // For example, 3 text bytes give 7, so PD becomes {type, 0x00, 0x07}.
            long fieldPDByteLength = textLength + 4;

            FieldFT = (byte)FTResEx.ExecuteFT;
            FieldFC = new byte[] { (byte)FCResEx.TEXTUALMESSAGEFC };
            FieldPD = new byte[] { (byte)TypeParEx.MSGRESPTEXTEX, (byte)(fieldPDByteLength >> 8), (byte)fieldPDByteLength };

            byte[] newFieldINFO = new byte[4 + textLength];
            // The ushort cast stops the shift from sign-extending a negative index into the high
            // byte.
            newFieldINFO[0] = (byte)((ushort)index >> 8);
            newFieldINFO[1] = (byte)index;
            newFieldINFO[2] = languageIndex;
            newFieldINFO[3] = msgCharLength;

            for (int i = 0; i < textLength; i++)
            {
                newFieldINFO[4 + i] = text[i];
            }

            // base.FieldINFO skips the decoding setter, so the properties are assigned by hand
            // below.
            base.FieldINFO = newFieldINFO;

            Index = index;
            LanguageIndex = languageIndex;
            MsgCharLength = msgCharLength;
            Text = text;
        }

        public ExecuteTextualMessageEx(UInt16 index, byte languageIndex, byte msgCharLength, byte[] text)
        {
            Init((Int16)index, languageIndex, msgCharLength, ref text);
        }

        [System.Runtime.InteropServices.DispId(51)]
        public new byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                // Any array is stored, but a null one or one under four bytes leaves the decoded
                // properties unchanged. This setter never updates PD, so PD keeps its previous
                // length bytes after a new INFO is assigned.
                base.FieldINFO = value;

                int indexLength = 2;

                if (value != null && value.Length >= indexLength + 2)
                {
                    // The bytes are swapped so that BitConverter on a little-endian machine
                    // decodes the index big-endian; for example, {0x01, 0x2C} gives 300.
                    byte[] indexbytes = new byte[2];
                    indexbytes[1] = FieldINFO[0];
                    indexbytes[0] = FieldINFO[1];

                    Index = BitConverter.ToInt16(indexbytes, 0);
                    LanguageIndex = FieldINFO[2];
                    MsgCharLength = FieldINFO[3];
                    // Text gets everything after the four header bytes, so a four-byte INFO yields
                    // an empty Text.
                    Text = new byte[FieldINFO.Length - 4];

                    for (int i = 4; i < FieldINFO.Length; i++)
                    {
                        Text[i - 4] = FieldINFO[i];
                    }
                }
            }
        }

        [System.Runtime.InteropServices.DispId(52)]
        public new String ToString()
        {
            return "ExecuteTextualMessageEx";
        }

        [System.Runtime.InteropServices.DispId(53)]
        public new IMessage Clone()
        {
            ExecuteTextualMessageEx retVal = new ExecuteTextualMessageEx();

            byte[] newFieldPD = null;

            if (FieldPD != null)
            {
                newFieldPD = new byte[FieldPD.Length];

                for (int i = 0; i < FieldPD.Length; i++)
                {
                    newFieldPD[i] = FieldPD[i];
                }
            }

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

            // The setter leaves PD alone, so the copy's PD is exactly the bytes copied above.
            retVal.FieldINFO = newFieldINFO;

            return retVal;
        }

    }
}
