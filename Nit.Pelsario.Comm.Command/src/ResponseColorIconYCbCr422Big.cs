/*
 * Builds and decodes the large-format icon message with FieldFT 127 and FieldFC 0x71. PD is 0x05
 * plus a big-endian length computed from width and height, and INFO holds three 16-bit big-endian
 * header values followed by the bitmap. Init fills both, while assigning FieldINFO only decodes
 * and leaves PD alone, so Clone keeps the PD it copied.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    [Guid("41D71533-2EDF-4510-ACE4-AC3A0C15073B")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ResponseColorIconYCbCr422Big : ColorIconYCbCr422Big, IMessage, IParse
    {
        public ResponseColorIconYCbCr422Big()
        {
            FieldFT = 127;
            FieldFC = new byte[1] { 0x71 };
            FieldPD = new byte[3] { 0x05, 0x00, 0x00 };
        }
        public ResponseColorIconYCbCr422Big(UInt16 iconProgressiveIndex, UInt16 widthPixel, UInt16 heightPixel, byte[] bitmapArray)
            : this()
        {
            // Each UInt16 is cast to Int16 with its bits intact, so 40000 travels as -25536 and
            // still encodes as {0x9C, 0x40}.
            Init((Int16)iconProgressiveIndex, (Int16)widthPixel, (Int16)heightPixel, ref bitmapArray);
        }
        [DispId(50)]
        public void Init(Int16 iconProgressiveIndex, Int16 widthPixel, Int16 heightPixel, ref byte[] bitmapArray)
        {
            Int64 length = 0;
            // This is two bytes per pixel plus six header bytes, computed in Int64 after an int
            // multiply. For example, 64 by 32 gives 4102 (0x1006), so PD is {0x05, 0x10, 0x06};
            // higher bits are dropped.
            Int64 lenValue = (Int64)(widthPixel * heightPixel) * 2 + 6;
            if (bitmapArray != null)
                length = bitmapArray.Length;
            FieldPD = new byte[3]
                {
                    0x05,
                    (byte)(lenValue >> 8),
                    (byte)(lenValue)
                };
            // INFO is sized from the actual bitmap, so its length need not match the PD length
            // when the bitmap is shorter or longer than width times height times two.
            byte[] info = new byte[6 + length];
            info[0] = (byte)(iconProgressiveIndex >> 8);
            info[1] = (byte)(iconProgressiveIndex);
            info[2] = (byte)(widthPixel >> 8);
            info[3] = (byte)(widthPixel);
            info[4] = (byte)(heightPixel >> 8);
            info[5] = (byte)(heightPixel);
            for (int cnt = 0; cnt < length; cnt++)
            {
                info[6 + cnt] = bitmapArray[cnt];
            }
            // This reaches the ColorIconYCbCr422Big setter, which decodes the same values. The
            // lines after it overwrite them and make BitmapArray reference the caller's array.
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
                // Arrays under six bytes are stored without touching the properties.
                if (value != null && value.Length >= 6)
                {
                    byte[] list = new byte[2];
                    // The bytes are swapped because BitConverter follows the host order; on a
                    // little-endian host this reads high byte first.
                    list[1] = FieldINFO[0];
                    list[0] = FieldINFO[1];
                    IconProgressiveIndex = BitConverter.ToInt16(list, 0);
                    list[1] = FieldINFO[2];
                    list[0] = FieldINFO[3];
                    WidthPixel = BitConverter.ToInt16(list, 0);
                    list[1] = FieldINFO[4];
                    list[0] = FieldINFO[5];
                    HeightPixel = BitConverter.ToInt16(list, 0);
                    BitmapArray = new byte[FieldINFO.Length - 6];
                    for (int cnt = 6; cnt < FieldINFO.Length; cnt++)
                    {
                        BitmapArray[cnt - 6] = FieldINFO[cnt];
                    }
                }

            }
        }

        [DispId(52)]
        public new string ToString()
        {
            return "ResponseColorIconYCbCr422Big";
        }

        [DispId(53)]
        public new IMessage Clone()
        {
            ResponseColorIconYCbCr422Big result = new ResponseColorIconYCbCr422Big();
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
