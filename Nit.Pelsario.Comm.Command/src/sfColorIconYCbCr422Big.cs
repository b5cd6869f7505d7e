/*
 * Decodes the large icon layout (16-bit big-endian index, width and height, then the bitmap) on
 * top of MessageSoft, with the same properties and setter logic as ColorIconYCbCr422Big. Clone
 * takes PD from the caller and copies only INFO, whose assignment rebuilds the properties on the
 * result.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    [Guid("A3254674-CE2B-4baa-BBEE-820576A24C70")]
    public class sfColorIconYCbCr422Big:MessageSoft, IMessageSoft, IMessage, IParse
    {
        private Int16 iconProgressiveIndex;
        [DispId(40)]
        public Int16 IconProgressiveIndex
        {
            get { return iconProgressiveIndex; }
            internal set { iconProgressiveIndex = value; }
        }


        private Int16 widthPixel;
        [DispId(41)]
        public Int16 WidthPixel
        {
            get { return widthPixel; }
            internal set { widthPixel = value; }
        }


        private Int16 heightPixel;
        [DispId(42)]
        public Int16 HeightPixel
        {
            get { return heightPixel; }
            internal set { heightPixel = value; }
        }


        private byte[] bitmapArray;
        [DispId(43)]
        public byte[] BitmapArray
        {
            get { return bitmapArray; }
            internal set { bitmapArray = value; }
        }

        [DispId(44)]
        public new byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;
                // An INFO of six or more bytes is decoded, with each pair swapped for
                // BitConverter's host order. For example, {0x00, 0x02, 0x00, 0x20, 0x00, 0x10,
                // ...} gives index 2, width 32 and height 16. Shorter arrays are only stored.
                if (value != null && value.Length >= 6)
                {
                    byte[] s2ByteArray = new byte[2];
                    s2ByteArray[1] = FieldINFO[0];
                    s2ByteArray[0] = FieldINFO[1];
                    IconProgressiveIndex = BitConverter.ToInt16(s2ByteArray, 0);
                    s2ByteArray[1] = FieldINFO[2];
                    s2ByteArray[0] = FieldINFO[3];
                    WidthPixel = BitConverter.ToInt16(s2ByteArray, 0);
                    s2ByteArray[1] = FieldINFO[4];
                    s2ByteArray[0] = FieldINFO[5];
                    HeightPixel = BitConverter.ToInt16(s2ByteArray, 0);
                    BitmapArray = new byte[value.Length - 6];
                    Array.Copy(value, 6, BitmapArray, 0, value.Length - 6);
                }
            }
        }

        [DispId(45)]
        public new string ToString()
        {
            return "sfColorIconYCbCr422Big";
        }

        [DispId(46)]
        public new IMessageSoft Clone(byte[] pd)
        {
            sfColorIconYCbCr422Big result = new sfColorIconYCbCr422Big();
            // Unlike the other Clone methods, PD comes from the argument rather than from this
            // message; INFO is still copied byte by byte.
            result.FieldPD=pd;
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
