/*
 * Base for the large icon format, whose INFO starts with three 16-bit big-endian values (index,
 * width, height) followed by the bitmap bytes. Assigning FieldINFO stores the array and decodes it
 * into the properties once it holds at least six bytes. Clone copies PD and INFO, and that setter
 * rebuilds the properties on the copy.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// Modalità estesa: contiene numero(16bit), larghezza(16bit), altezza(16bit), vettore di Byte
    /// </summary>
    [Guid("F82853EC-DBA0-48e7-9FF8-762A0A516674")]
    public class ColorIconYCbCr422Big : Message, IMessage, IParse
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
                // Arrays under six bytes are stored but leave the properties as they were.
                // Example: {0x00, 0x05, 0x01, 0x00, 0x00, 0x40, ...} gives index 5, width 256 and
                // height 64, and BitmapArray receives everything from byte 6 on.
                if (value != null && value.Length >= 6)
                {
                    // Each pair is swapped into this buffer because BitConverter uses the host
                    // byte order; on a little-endian host this reads high byte first. Values of
                    // 0x8000 and above come out negative, since the properties are Int16.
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
            return "ColorIconYCbCr422Big";
        }

        [DispId(46)]
        public new IMessage Clone()
        {
            // FT and FC are not copied; the result keeps whatever the parameterless constructor
            // gives.
            ColorIconYCbCr422Big result = new ColorIconYCbCr422Big();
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
