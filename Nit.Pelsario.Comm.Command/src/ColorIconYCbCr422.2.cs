/*
 * Base for the small icon format, whose INFO is a two-byte big-endian index, a one-byte width, a
 * one-byte height and then the bitmap bytes. Assigning FieldINFO stores the array and, when it is
 * at least four bytes long, decodes it into four properties that can be set only inside this
 * assembly. Clone copies PD and INFO and lets that same setter repopulate the properties on the
 * copy. ToString and Clone are declared new, so they run only when called through a reference of
 * this type.
 */
using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.Comm.Command;
using Nit.Pelsario.ByteArrayEditor;

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// Modalita estesa: contiene numero (16bit)<br/>
    /// larghezza(01)<br/>
    /// altezza(01)<br/>
    /// vettore di Byte
    /// </summary>
    public class ColorIconYCbCr422 : Message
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
                // Shorter arrays are still stored but leave the decoded properties at their
                // previous values. Example: {0x01, 0x2C, 0x10, 0x08, b0, b1} gives index 300,
                // width 16, height 8 and a two-byte bitmap.
                if (value != null && value.Length >= 4)
                {
                    // The bytes are swapped before BitConverter, which follows the host byte
                    // order, so on a little-endian host the index is read high byte first.
                    byte[] list = new byte[2];
                    list[1] = FieldINFO[0];
                    list[0] = FieldINFO[1];
                    IconProgressiveIndex = BitConverter.ToInt16(list, 0);
                    WidthPixel = (byte)(FieldINFO[2]);
                    HeightPixel = (byte)(FieldINFO[3]);
                    BitmapArray = new byte[FieldINFO.Length-4];
                    for (int cnt = 4; cnt < FieldINFO.Length; cnt++)
                    {
                        BitmapArray[cnt - 4] = FieldINFO[cnt];
                    }
                }
            }
        }

        [DispId(45)]
        public new string ToString()
        {
            return "ColorIconYCbCr422";
        }

        [DispId(46)]
        public new IMessage Clone()
        {
            ColorIconYCbCr422 result = new ColorIconYCbCr422();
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
