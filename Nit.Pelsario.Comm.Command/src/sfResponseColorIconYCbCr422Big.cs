/*
 * Builds and decodes the Response frame (FT 127, FC 113) for a big YCbCr 4:2:2 color icon. Init
 * encodes index, width and height as 16-bit values, high byte first, then appends the bitmap to
 * INFO and sets the matching properties itself. Assigning FieldINFO through this class does the
 * reverse, splitting a received INFO back into those properties. IsValid accepts a PD only when it
 * marks a data page.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    [Guid("02688371-A3AF-491e-8947-6B862AB7C157")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class sfResponseColorIconYCbCr422Big : sfColorIconYCbCr422Big, IMessageSoft, IMessage, IParse
    {
        public sfResponseColorIconYCbCr422Big()
        {
            base.FieldFT = 127;
            base.FieldFC = new byte[1] { 113 };
        }

        public sfResponseColorIconYCbCr422Big(ushort iconProgressiveIndex, ushort widthPixel, ushort heightPixel, byte[] bitmapArray)
            : this()
        {
            // The ushort values are cast to short, so 40000 becomes -25536. Init still writes the
            // same bytes 0x9C 0x40, so the wire form is unchanged.
            Init((short)iconProgressiveIndex, (short)widthPixel, (short)heightPixel, ref bitmapArray);
        }

        [DispId(50)]
        public void Init(short iconProgressiveIndex, short widthPixel, short heightPixel, ref byte[] bitmapArray)
        {
            long num = 0;
            if (bitmapArray != null)
            {
                num = bitmapArray.Length;
            }
            byte[] array = new byte[6 + num];
            array[0] = (byte)(iconProgressiveIndex >> 8);
            array[1] = (byte)iconProgressiveIndex;
            array[2] = (byte)(widthPixel >> 8);
            array[3] = (byte)widthPixel;
            array[4] = (byte)(heightPixel >> 8);
            array[5] = (byte)heightPixel;
            for (int i = 0; i < num; i++)
            {
                array[6 + i] = bitmapArray[i];
            }
            // Set on the base, not through this class's FieldINFO, so no decoding runs; the
            // properties are assigned directly below.
            base.FieldINFO = array;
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
                // INFO shorter than the 6-byte header is stored but leaves the decoded properties
                // untouched.
                if (value == null || value.Length < 6)
                {
                    return;
                }
                // Each two-byte value is reversed for BitConverter: INFO 00 03 00 10 00 08
                // followed by 256 bytes gives index 3, width 16, height 8 and a 256-byte bitmap.
                byte[] array = new byte[2];
                array[1] = FieldINFO[0];
                array[0] = FieldINFO[1];
                IconProgressiveIndex = BitConverter.ToInt16(array, 0);
                array[1] = FieldINFO[2];
                array[0] = FieldINFO[3];
                WidthPixel = BitConverter.ToInt16(array, 0);
                array[1] = FieldINFO[4];
                array[0] = FieldINFO[5];
                HeightPixel = BitConverter.ToInt16(array, 0);
                // The bitmap is everything after the header, so an INFO of exactly 6 bytes gives
                // an empty array.
                BitmapArray = new byte[FieldINFO.Length - 6];
                for (int i = 6; i < FieldINFO.Length; i++)
                {
                    BitmapArray[i - 6] = FieldINFO[i];
                }
            }
        }

        [DispId(52)]
        public new string ToString()
        {
            return "sfResponseColorIconYCbCr422Big";
        }

        [DispId(53)]
        public new bool IsValid(byte[] pd)
        {
            // Only PD[0] is checked, against 5, the data-page marker; a null or empty pd throws.
            if (pd[0] != 5)
            {
                return false;
            }
            return true;
        }

        [DispId(54)]
        public new IMessage Clone()
        {
            // The new instance sets FT and FC. The copied INFO goes through this class's
            // FieldINFO, so the clone's properties are decoded again.
            sfResponseColorIconYCbCr422Big sfResponseColorIconYCbCr422Big2 = new sfResponseColorIconYCbCr422Big();
            byte[] array = null;
            if (FieldPD != null)
            {
                array = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; i++)
                {
                    array[i] = FieldPD[i];
                }
            }
            sfResponseColorIconYCbCr422Big2.FieldPD = array;
            byte[] array2 = null;
            if (FieldINFO != null)
            {
                array2 = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; i++)
                {
                    array2[i] = FieldINFO[i];
                }
            }
            sfResponseColorIconYCbCr422Big2.FieldINFO = array2;
            return sfResponseColorIconYCbCr422Big2;
        }
    }
}
