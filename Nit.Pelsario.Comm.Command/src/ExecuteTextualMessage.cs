/*
 * Builds the execute response that carries a textual message. INFO is [index high, index low,
 * language index, character length, text bytes...], and PD is a type byte followed by the
 * big-endian INFO length. Init encodes the fields into both arrays and sets the parsed properties
 * directly. The FieldINFO setter works the other way: it decodes an assigned INFO into Index,
 * LanguageIndex, MsgCharLength and Text, and recomputes PD. Clone assigns PD and then INFO, so the
 * copy ends with the PD that the setter recomputes.
 */
using System;
using Nit.Pelsario.ByteArrayEditor;

namespace Nit.Pelsario.Comm.Command
{
    [System.Runtime.InteropServices.Guid("3370EC69-5467-4c1a-8379-F000DF06B5B1")]
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    public class ExecuteTextualMessage
        : TextualMessage, IMessage, IParse
    {
        public ExecuteTextualMessage()
        {
            FieldFT = (byte)FTResEx.ExecuteFT;
            FieldFC = new byte[] { (byte)FCResEx.TEXTUALMESSAGEFC };
            // The default PD reports a length of zero until Init or the FieldINFO setter fills it.
            FieldPD = new byte[] { (byte)TypeParEx.MSGRESPTEXT, 0, 0 };
        }

        [System.Runtime.InteropServices.DispId(50)]
        public void Init(Int16 index, byte languageIndex, byte msgCharLength, ref byte[] text)
        {
            // A null text counts as empty, so INFO is then just the four header bytes and the PD
            // length is 4.
            long textLength = 0;

            if (text != null)
                textLength = text.Length;

            // The length counts the four header bytes plus the text. For example, 10 text bytes
            // give 14, so PD becomes {type, 0x00, 0x0E}; the byte casts keep only the low 16 bits.
            long fieldPDByteLength = textLength + 4;

            FieldFT = (byte)FTResEx.ExecuteFT;
            FieldFC = new byte[] { (byte)FCResEx.TEXTUALMESSAGEFC };
            FieldPD = new byte[] { (byte)TypeParEx.MSGRESPTEXT, (byte)(fieldPDByteLength >> 8), (byte)fieldPDByteLength };

            byte[] newFieldINFO = new byte[4 + textLength];
            // Casting to ushort before the shift keeps sign bits out of the high byte; for
            // example, index -25536 (0x9C40) gives 0x9C then 0x40.
            newFieldINFO[0] = (byte)((ushort)index >> 8);
            newFieldINFO[1] = (byte)index;
            newFieldINFO[2] = languageIndex;
            newFieldINFO[3] = msgCharLength;

            for (int i = 0; i < textLength; i++)
            {
                newFieldINFO[4 + i] = text[i];
            }

            // Writing base.FieldINFO bypasses this class's decoding setter, so the properties are
            // assigned below and PD keeps the value computed above.
            base.FieldINFO = newFieldINFO;

            Index = index;
            LanguageIndex = languageIndex;
            MsgCharLength = msgCharLength;
            Text = text;
        }

        public ExecuteTextualMessage(UInt16 index, byte languageIndex, byte msgCharLength, byte[] text)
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
                // The value is stored first. A null array, or one shorter than the four-byte
                // header, is kept but leaves Index, LanguageIndex, MsgCharLength, Text and PD as
                // they were.
                base.FieldINFO = value;

                int indexLength = 2;

                if (value != null && value.Length >= indexLength + 2)
                {
                    // Swapping the bytes lets BitConverter, on a little-endian machine, read
                    // INFO[0] as the high byte; for example, {0x01, 0x2C} decodes to 300.
                    byte[] indexbytes = new byte[2];
                    indexbytes[0] = FieldINFO[1];
                    indexbytes[1] = FieldINFO[0];

                    Index = BitConverter.ToInt16(indexbytes, 0);
                    LanguageIndex = FieldINFO[2];
                    MsgCharLength = FieldINFO[3];
                    Text = new byte[FieldINFO.Length - 4];

                    for (int i = 4; i < FieldINFO.Length; i++)
                    {
                        Text[i - 4] = FieldINFO[i];
                    }

                    //FieldPD
                    UInt16 textLength = Convert.ToUInt16(FieldINFO.Length);
                    byte[] newPD = new byte[3];
                    newPD[2] = (byte)textLength;
                    newPD[1] = (byte)(textLength >> 8);
                    newPD[0] = (byte)TypeParEx.MSGRESPTEXT;

                    FieldPD = newPD;
                }
            }
        }

        [System.Runtime.InteropServices.DispId(52)]
        public new String ToString()
        {
            return "ExecuteTextualMessage";
        }

        [System.Runtime.InteropServices.DispId(53)]
        public new IMessage Clone()
        {
            ExecuteTextualMessage retVal = new ExecuteTextualMessage();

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

            // This assignment runs the decoding setter, which also overwrites the PD copied just
            // above whenever INFO has at least four bytes.
            retVal.FieldINFO = newFieldINFO;

            return retVal;
        }

    }
}
