/*
 * Builds and decodes the small-format icon message with FieldFT 125 and FieldFC 0x6D, whose
 * three-byte PD is 0x05 followed by a big-endian length. Init, reached from the four-argument
 * constructor, writes the header and bitmap into INFO and derives the length from width and
 * height. Assigning FieldINFO directly decodes it and recomputes PD the same way. Clone therefore
 * ends with a PD derived from the copied INFO, not the copied PD, whenever INFO has four or more
 * bytes.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("A7A428D8-060D-46ba-8E1C-769DAAD5D440")]
    public class ExecuteColorIconYCbCr422 : ColorIconYCbCr422, IMessage, IParse
    {
        public ExecuteColorIconYCbCr422()
        {
            FieldFT = 125;
            FieldFC = new byte[1] { 0x6D };
            FieldPD = new byte[3] { 5, 0, 0 };
        }
        public ExecuteColorIconYCbCr422(UInt16 iconProgressiveIndex, byte widthPixel, byte heightPixel, byte[] bitmapArray)
            : this()
        {
            // The UInt16 index is cast to Int16 with its bits kept, so 40000 becomes -25536 yet
            // encodes to the same two bytes.
            Init((Int16)iconProgressiveIndex, widthPixel, heightPixel, ref bitmapArray);
        }

        [DispId(50)]
        public void Init(Int16 iconProgressiveIndex, byte widthPixel, byte heightPixel, ref byte[] bitmapArray)
        {
            Int64 length = 0;
            // The length is two bytes per pixel plus four header bytes, taken from the dimensions
            // rather than the bitmap's actual size. For example, 16 by 8 gives 260 (0x0104), so PD
            // becomes {0x05, 0x01, 0x04}. Only the low 16 bits reach PD.
            Int64 lenValue = (Int64)(widthPixel * heightPixel) * 2 + 4;
            if (bitmapArray != null)
                length = bitmapArray.Length;
            FieldPD = new byte[3]
                {
                    0x05,
                    (byte)(lenValue >> 8),
                    (byte)(lenValue)
                };
            byte[] info = new byte[4 + length];
            info[0] = (byte)(iconProgressiveIndex >> 8);
            info[1] = (byte)(iconProgressiveIndex);
            info[2] = (byte)(widthPixel);
            info[3] = (byte)(heightPixel);
            for (int cnt = 0; cnt < length; cnt++)
            {
                info[4 + cnt] = bitmapArray[cnt];
            }
            // base.FieldINFO is the ColorIconYCbCr422 setter, which already decodes these values
            // without touching PD. The assignments below then overwrite them, leaving BitmapArray
            // as the caller's own array (or null) instead of the copy.
            base.FieldINFO = info;
            IconProgressiveIndex = iconProgressiveIndex;
            WidthPixel = widthPixel;
            HeightPixel = heightPixel;
            BitmapArray = bitmapArray;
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
                if (value != null && value.Length >= 4)
                {
                    byte[] list = new byte[2];
                    list[0] = FieldINFO[1];
                    list[1] = FieldINFO[0];
                    IconProgressiveIndex = BitConverter.ToInt16(list, 0);
                    WidthPixel = (byte)(FieldINFO[2]);
                    HeightPixel = (byte)(FieldINFO[3]);
                    BitmapArray = new byte[FieldINFO.Length - 4];
                    for (int cnt = 4; cnt < FieldINFO.Length; cnt++)
                    {
                        BitmapArray[cnt - 4] = FieldINFO[cnt];
                    }
                    // Convert.ToUInt16 throws OverflowException above 65535, which 200 by 200
                    // reaches (80004).
                    UInt16 len = Convert.ToUInt16((WidthPixel * HeightPixel)*2+4);
                    FieldPD = new byte[3] { 0x05, (byte)(len >> 8), (byte)(len) };
                }

            }
        }

        [DispId(52)]
        public new string ToString()
        {
            return "ExecuteColorIconYCbCr422";
        }

        [DispId(53)]
        public new IMessage Clone()
        {
            ExecuteColorIconYCbCr422 result = new ExecuteColorIconYCbCr422();
            byte[] pd = null;
            if (FieldPD != null)
            {
                pd = new byte[FieldPD.Length];
                for (int cnt = 0; cnt < FieldPD.Length; cnt++)
                {
                    pd[cnt] = FieldPD[cnt];
                }
            }
            result.FieldPD = pd;
            byte[] info = null;
            if (FieldINFO != null)
            {
                info = new byte[FieldINFO.Length];
                for (int cnt = 0; cnt < FieldINFO.Length; cnt++)
                {
                    info[cnt] = FieldINFO[cnt];
                }
            }
            result.FieldINFO = info;
            return result;
        }
    }
}
