/*
 * Builds and decodes the payloads of three message families: a big grayscale icon transfer, a
 * firmware version report and an extended menu entry. In each family, the class derived from
 * Message overrides the FieldINFO setter. Assigning a whole INFO array to it decodes the
 * big-endian bytes into typed properties or fields. For the icon and firmware families, subclasses
 * fix FieldFT (126, 127 or 125) and FieldFC in their constructors. Their Init methods go the other
 * way, encoding values into FieldPD and FieldINFO. Most Clone methods make a new instance and
 * assign it fresh copies of FieldPD and FieldINFO, so the setter decodes the copy again.
 */
using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.ByteArrayEditor;




namespace Nit.Pelsario.Comm.Command
{
    #region GRAY_ICON_BIG Variants Management (DEPRECATED)
    // data type is handled only as big endian
    [Guid("8630F68F-89A0-497c-9301-AE8648563A03")]
    public class GrayIconBig : Message, IParse
    {
        /// <summary>
        /// Header values taken from the first six INFO bytes. They are refreshed only when a whole
        /// array is assigned to FieldINFO, so writing single elements of that array leaves them
        /// unchanged.
        /// </summary>
        private short iconProgressiveIndex;
        private short widthPixel;
        private short heightPixel;
        /// <summary>
        /// Pixel bytes that follow the six-byte header. The GrayIconBig setter never fills this;
        /// only the Response and Execute setters and their Init methods do.
        /// </summary>
        private byte[] bitmapArray;

        [DispId(40)]
        public short IconProgressiveIndex
        {
            get { return iconProgressiveIndex; }
            internal set { iconProgressiveIndex = value; }
        }

        [DispId(41)]
        public short WidthPixel
        {
            get { return widthPixel; }
            internal set { widthPixel = value; }
        }

        [DispId(42)]
        public short HeightPixel
        {
            get { return heightPixel; }
            internal set { heightPixel = value; }
        }

        [DispId(43)]
        public byte[] BitmapArray
        {
            get { return bitmapArray; }
            internal set { bitmapArray = value; }
        }

        [DispId(44)]
        public override byte[] FieldINFO
        {
            get { return base.FieldINFO; }
            set
            {
                // The raw bytes are stored first because the decoding below reads them back
                // through the FieldINFO getter. A null array, or one shorter than six bytes, is
                // still stored, but the three header properties keep their previous values.
                base.FieldINFO = value;
                if (value != null && value.Length >= 6)
                {
                    // Each byte pair is swapped into temp because BitConverter uses the host byte
                    // order; on a little-endian host this yields the big-endian value. For
                    // example, bytes 0x01,0x02 become temp {0x02,0x01}, so IconProgressiveIndex is
                    // 258.
                    byte[] temp = new byte[2];
//Big Endian:
                    temp[1] = FieldINFO[0];
                    temp[0] = FieldINFO[1];
                    IconProgressiveIndex = BitConverter.ToInt16(temp, 0);
                    temp[1] = FieldINFO[2];
                    temp[0] = FieldINFO[3];
                    WidthPixel = BitConverter.ToInt16(temp, 0);
                    temp[1] = FieldINFO[4];
                    temp[0] = FieldINFO[5];
                    HeightPixel = BitConverter.ToInt16(temp, 0);
                }
            }
        }

        [DispId(45)]
        public override string ToString()
        {
            return "GrayIconBig";
        }

        [DispId(46)]
        public override IMessage Clone()
        {
            // Copies FieldPD and FieldINFO element by element into new arrays, so the clone is not
            // handed the original's arrays. FieldFT and FieldFC are not copied and come from the
            // new instance's own constructor. FieldINFO is assigned last, which runs the override
            // setter and decodes the header properties for the clone.
            GrayIconBig newMessage = new GrayIconBig();
            byte[] newFT = null;
            if (FieldPD != null)
            {
                newFT = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; ++i)
                {
                    newFT[i] = FieldPD[i];
                }
            }
            newMessage.FieldPD = newFT;
            byte[] newFieldINFO = null;
            if (FieldINFO != null)
            {
                newFieldINFO = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; ++i)
                {
                    newFieldINFO[i] = FieldINFO[i];
                }
            }
            newMessage.FieldINFO = newFieldINFO;
            return newMessage;
        }
    }

    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("878829E0-FF75-42a5-8E92-A371241155BD")]
    public class AskGrayIconBig : GrayIconBig, IParse
    {
        /// <summary>
        /// Request form: frame type 126, command code 0x6F and a single zero PD byte. No INFO
        /// payload is set here.
        /// </summary>
        public AskGrayIconBig() : base()
        {
            FieldFT = 126;
            FieldFC = new byte[1] { 0x6F };
            FieldPD = new byte[1] { 0 };
        }

        /// <summary>
        /// Declared with new, so it hides ToString rather than overriding it. A call through a
        /// GrayIconBig or object reference still returns "GrayIconBig"; the other ToString methods
        /// in the subclasses behave the same way.
        /// </summary>
        [DispId(50)]
        public new string ToString()
        {
            return "AskGrayIconBig";
        }

        [DispId(51)]
        public override IMessage Clone()
        {
            // The new AskGrayIconBig first restores its fixed FT, FC and PD values; the copied PD
            // and INFO arrays then replace PD and INFO.
            AskGrayIconBig newMessage = new AskGrayIconBig();
            byte[] newFT = null;
            if (FieldPD != null)
            {
                newFT = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; ++i)
                {
                    newFT[i] = FieldPD[i];
                }
            }
            newMessage.FieldPD = newFT;
            byte[] newFieldINFO = null;
            if (FieldINFO != null)
            {
                newFieldINFO = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; ++i)
                {
                    newFieldINFO[i] = FieldINFO[i];
                }
            }
            newMessage.FieldINFO = newFieldINFO;

            return newMessage;
        }
    }

    [Guid("F4E8B073-291E-42cc-85EC-77F6381D205B")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ResponseGrayIconBig : GrayIconBig, IParse
    {
        /// <summary>
        /// Response form: frame type 127, command code 0x6F and PD {5,0,0}. Init fills in the two
        /// zero length bytes.
        /// </summary>
        public ResponseGrayIconBig() : base()
        {
            FieldFT = 127;
            FieldFC = new byte[1] { 0x6F };
            FieldPD = new byte[3] { 5, 0, 0 };
        }

        /// <summary>
        /// The ushort arguments are cast to short here and back to ushort inside Init, so values
        /// above 32767 keep their bit pattern. For example, 40000 becomes short -25536 and is still
        /// written as bytes 0x9C,0x40.
        /// </summary>
        public ResponseGrayIconBig(ushort iconProgressiveIndex, ushort widthPixel, ushort heightPixel, byte[]bitmapArray) : this()
        {
            this.Init((short)iconProgressiveIndex, (short)widthPixel, (short)heightPixel, ref bitmapArray);
        }

        /// <summary>
        /// Encodes the header and pixels into a new INFO array and the payload length into PD bytes
        /// 1 and 2. The length comes from width*height+6, while the INFO array is sized from
        /// bitmapArray. The two therefore agree only when the bitmap holds exactly width*height
        /// bytes. A null bitmapArray gives a six-byte, header-only INFO.
        /// </summary>
        [DispId(50)]
        public void Init(short iconProgressiveIndex, short widthPixel, short heightPixel, ref byte[] bitmapArray)
        {
            long bitmapArrayLenght = 0;
            if (bitmapArray != null)
                bitmapArrayLenght = bitmapArray.Length;
            // Only the low 16 bits of FtLen reach PD. For example, a 32x32 icon gives 1030 =
            // 0x0406, so PD[1] is 0x04 and PD[2] is 0x06.
            Int32 FtLen = (Int32)(widthPixel * heightPixel + 6);

            FieldFT = 127;
            FieldFC = new byte[1] { 0x6F }; // CID_GRAY_ICON_BIG

            FieldPD = new byte[3];
            FieldPD[0] = (byte)5; //cmdlevel 2(Download) - cmdtype 3(DataPage)
            FieldPD[1] = (byte)(FtLen >> 8); //lenght of the following INFO packets

            FieldPD[2] = (byte)FtLen;

            byte[] newFieldINFO = new byte[6+bitmapArrayLenght];
            //data payload
//Big Endian:
            newFieldINFO[0] = (byte)((ushort)iconProgressiveIndex >> 8);
            newFieldINFO[1] = (byte)(ushort)iconProgressiveIndex;
            newFieldINFO[2] = (byte)((ushort)widthPixel >> 8);
            newFieldINFO[3] = (byte)(ushort)widthPixel;
            newFieldINFO[4] = (byte)((ushort)heightPixel >> 8);
            newFieldINFO[5] = (byte)(ushort)heightPixel;
            for (int i = 0; i < bitmapArrayLenght; ++i)
            {
                newFieldINFO[6 + i] = bitmapArray[i];
            }
            // Written through base so the override setter does not decode it again; that is why
            // the properties are assigned explicitly below. BitmapArray receives the caller's
            // array reference, not a copy.
            base.FieldINFO = newFieldINFO;

            IconProgressiveIndex = iconProgressiveIndex;
            WidthPixel = widthPixel;
            HeightPixel = heightPixel;
            BitmapArray = bitmapArray;
        }

        [DispId(51)]
        public override byte[] FieldINFO
        {
            get { return base.FieldINFO; }
            set
            {
                // Unlike the GrayIconBig setter, this one also copies every byte after the header
                // into a new BitmapArray. A six-byte INFO yields an empty bitmap. An INFO shorter
                // than six bytes leaves all four properties unchanged.
                base.FieldINFO = value;
                if (value != null && value.Length >= 6)
                {
                    byte[] temp = new byte[2];
//Big Endian:
                    temp[1] = FieldINFO[0];
                    temp[0] = FieldINFO[1];
                    IconProgressiveIndex = BitConverter.ToInt16(temp, 0);
                    temp[1] = FieldINFO[2];
                    temp[0] = FieldINFO[3];
                    WidthPixel = BitConverter.ToInt16(temp, 0);
                    temp[1] = FieldINFO[4];
                    temp[0] = FieldINFO[5];
                    HeightPixel = BitConverter.ToInt16(temp, 0);

                    BitmapArray = new byte[FieldINFO.Length - 6];
                    for (int i = 6; i < FieldINFO.Length; ++i)
                    {
                        this.BitmapArray[i - 6] = FieldINFO[i];
                    }
                }
            }
        }

        [DispId(52)]
        public new string ToString()
        {
            return "ResponseGrayIconBig";
        }

        [DispId(53)]
        public override IMessage Clone()
        {
            // Assigning the copied INFO runs the setter above, so the clone gets its own
            // BitmapArray decoded from the bytes instead of sharing the original's.
            ResponseGrayIconBig newMessage = new ResponseGrayIconBig();
            byte[] newFT = null;
            if (FieldPD != null)
            {
                newFT = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; ++i)
                {
                    newFT[i] = FieldPD[i];
                }
            }
            newMessage.FieldPD = newFT;
            byte[] newFieldINFO = null;
            if (FieldINFO != null)
            {
                newFieldINFO = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; ++i)
                {
                    newFieldINFO[i] = FieldINFO[i];
                }
            }
            newMessage.FieldINFO = newFieldINFO;

            return newMessage;
        }
    }

    [Guid("90F703BB-E7FA-4a5e-8DF5-2E1F4527A6E5")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ExecuteGrayIconBig : GrayIconBig, IParse
    {
        /// <summary>
        /// Same layout as the response form but with frame type 125. The rest of this class repeats
        /// ResponseGrayIconBig with that frame type, so a layout change has to be made in both.
        /// </summary>
        public ExecuteGrayIconBig() : base()
        {
            FieldFT = 125;
            FieldFC = new byte[1] { 0x6F };
            FieldPD = new byte[3] { 5, 0, 0 };
        }

        public ExecuteGrayIconBig(ushort iconProgressiveIndex, ushort widthPixel, ushort heightPixel, byte[] bitmapArray) : this()
        {
            this.Init((short)iconProgressiveIndex, (short)widthPixel, (short)heightPixel, ref bitmapArray);
        }

        [DispId(50)]
        public void Init(short iconProgressiveIndex, short widthPixel, short heightPixel, ref byte[] bitmapArray)
        {
            long bitmapArrayLenght = 0;
            if (bitmapArray != null)
                bitmapArrayLenght = bitmapArray.Length;
            Int32 FtLen = (Int32)(widthPixel * heightPixel + 6);

            FieldFT = 125;
            FieldFC = new byte[1] { 0x6F }; // CID_GRAY_ICON_BIG

            FieldPD = new byte[3];
            FieldPD[0] = (byte)5; //cmdlevel 2(Download) - cmdtype 3(DataPage)
            FieldPD[1] = (byte)(FtLen >> 8); //lenght of the following INFO packets

            FieldPD[2] = (byte)FtLen;

            byte[] newFieldINFO = new byte[6 + bitmapArrayLenght];
            //data payload
//Big Endian:
            newFieldINFO[0] = (byte)((ushort)iconProgressiveIndex >> 8);
            newFieldINFO[1] = (byte)(ushort)iconProgressiveIndex;
            newFieldINFO[2] = (byte)((ushort)widthPixel >> 8);
            newFieldINFO[3] = (byte)(ushort)widthPixel;
            newFieldINFO[4] = (byte)((ushort)heightPixel >> 8);
            newFieldINFO[5] = (byte)(ushort)heightPixel;
            for (int i = 0; i < bitmapArrayLenght; ++i)
            {
                newFieldINFO[6 + i] = bitmapArray[i];
            }
            base.FieldINFO = newFieldINFO;

            IconProgressiveIndex = iconProgressiveIndex;
            WidthPixel = widthPixel;
            HeightPixel = heightPixel;
            BitmapArray = bitmapArray;
        }

        /// <summary>
        /// Same decoding as ResponseGrayIconBig, including the copy of every byte after the header
        /// into BitmapArray.
        /// </summary>
        [DispId(51)]
        public override byte[] FieldINFO
        {
            get { return base.FieldINFO; }
            set
            {
                base.FieldINFO = value;
                if (value != null && value.Length >= 6)
                {
                    byte[] temp = new byte[2];
//Big Endian:
                    temp[1] = FieldINFO[0];
                    temp[0] = FieldINFO[1];
                    IconProgressiveIndex = BitConverter.ToInt16(temp, 0);
                    temp[1] = FieldINFO[2];
                    temp[0] = FieldINFO[3];
                    WidthPixel = BitConverter.ToInt16(temp, 0);
                    temp[1] = FieldINFO[4];
                    temp[0] = FieldINFO[5];
                    HeightPixel = BitConverter.ToInt16(temp, 0);

                    BitmapArray = new byte[FieldINFO.Length - 6];
                    for (int i = 6; i < FieldINFO.Length; ++i)
                    {
                        this.BitmapArray[i - 6] = FieldINFO[i];
                    }
                }
            }
        }

        [DispId(52)]
        public new string ToString()
        {
            return "ExecuteGrayIconBig";
        }

        [DispId(53)]
        public override IMessage Clone()
        {
            ExecuteGrayIconBig newMessage = new ExecuteGrayIconBig();
            byte[] newFT = null;
            if (FieldPD != null)
            {
                newFT = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; ++i)
                {
                    newFT[i] = FieldPD[i];
                }
            }
            newMessage.FieldPD = newFT;
            byte[] newFieldINFO = null;
            if (FieldINFO != null)
            {
                newFieldINFO = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; ++i)
                {
                    newFieldINFO[i] = FieldINFO[i];
                }
            }
            newMessage.FieldINFO = newFieldINFO;

            return newMessage;
        }
    }
    #endregion GRAY_ICON_BIG Variants Management (DEPRECATED)


    #region CID_FW_VERSION Variants Management
    [Guid("60E82A70-7EC5-4cec-A333-C846066A3D68")]
    public class FwVersion : Message, IParse
    {
        /// <summary>
        /// Three single-byte version parts, refreshed from INFO bytes 0 to 2 whenever a whole INFO
        /// array is assigned.
        /// </summary>
        private byte version;
        private byte release;
        private byte build;

        [DispId(40)]
        public byte Version
        {
            get { return version; }
            internal set { version = value; }
        }

        [DispId(41)]
        public byte Release
        {
            get { return release; }
            internal set { release = value; }
        }

        [DispId(42)]
        public byte Build
        {
            get { return build; }
            internal set { build = value; }
        }

        [DispId(43)]
        public override byte[] FieldINFO
        {
            get { return base.FieldINFO; }
            set
            {
                base.FieldINFO = value;
                // Arrays shorter than three bytes are stored but leave Version, Release and Build
                // at their previous values.
                if (value != null && value.Length >= 3)
                {
                    Version = FieldINFO[0];
                    Release = FieldINFO[1];
                    Build = FieldINFO[2];
                }
            }
        }

        [DispId(44)]
        public override string ToString()
        {
            return "FwVersion";
        }

        [DispId(45)]
        public override IMessage Clone()
        {
            FwVersion newMessage = new FwVersion();
            byte[] newFT = null;
            if (FieldPD != null)
            {
                newFT = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; ++i)
                {
                    newFT[i] = FieldPD[i];
                }
            }
            newMessage.FieldPD = newFT;
            byte[] newFieldINFO = null;
            if (FieldINFO != null)
            {
                newFieldINFO = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; ++i)
                {
                    newFieldINFO[i] = FieldINFO[i];
                }
            }
            newMessage.FieldINFO = newFieldINFO;
            return newMessage;
        }
    }

    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("9AE1483A-C183-48c5-99B8-80F55701C711")]
    public class AskFwVersion : FwVersion, IParse
    {
        /// <summary>
        /// Request form: frame type 126, command code 0x81 and PD {0}, with no INFO.
        /// </summary>
        public AskFwVersion() : base()
        {
            FieldFT = 126;
            FieldFC = new byte[1] { 0x81 };
            FieldPD = new byte[1] { 0 };
        }

        [DispId(50)]
        public new string ToString()
        {
            return "AskFwVersion";
        }

        [DispId(51)]
        public override IMessage Clone()
        {
            AskFwVersion newMessage = new AskFwVersion();
            byte[] newFT = null;
            if (FieldPD != null)
            {
                newFT = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; ++i)
                {
                    newFT[i] = FieldPD[i];
                }
            }
            newMessage.FieldPD = newFT;
            byte[] newFieldINFO = null;
            if (FieldINFO != null)
            {
                newFieldINFO = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; ++i)
                {
                    newFieldINFO[i] = FieldINFO[i];
                }
            }
            newMessage.FieldINFO = newFieldINFO;

            return newMessage;
        }
    }

    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("380615B3-C548-437f-B055-505A4752B461")]
    public class ResponseFwVersion : FwVersion, IParse
    {
        public ResponseFwVersion() : base()
        {
            FieldFT = 127;
            FieldFC = new byte[1] { 0x81 };
            // The single PD byte equals the INFO length used by this form, 3.
            FieldPD = new byte[1] { 3 };
            // Assigned through the override setter, so the three version properties are decoded as
            // zero.
            FieldINFO = new byte[3];
    	}

        public ResponseFwVersion(byte version, byte release, byte build) : this()
        {
            this.Init(version, release, build);
        }

        [DispId(50)]
        public void Init(byte version, byte release, byte build)
        {
            FieldFT = 127;
            FieldFC = new byte[1] { 0x81 };
            FieldPD = new byte[1] { 3 };

            // Assigning a new zeroed array runs the setter, which decodes zeros. The element
            // writes that follow do not run the setter again, so the properties are assigned
            // explicitly afterwards.
            FieldINFO = new byte[3];
            FieldINFO[0] = version;
            FieldINFO[1] = release;
            FieldINFO[2] = build;
            Version = version;
            Release = release;
            Build = build;
        }

        [DispId(51)]
        public new string ToString()
        {
            return "ResponseFwVersion";
        }

        [DispId(52)]
        public override IMessage Clone()
        {
            ResponseFwVersion newMessage = new ResponseFwVersion();
            byte[] newFT = null;
            if (FieldPD != null)
            {
                newFT = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; ++i)
                {
                    newFT[i] = FieldPD[i];
                }
            }
            newMessage.FieldPD = newFT;
            byte[] newFieldINFO = null;
            if (FieldINFO != null)
            {
                newFieldINFO = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; ++i)
                {
                    newFieldINFO[i] = FieldINFO[i];
                }
            }
            newMessage.FieldINFO = newFieldINFO;

            return newMessage;
        }
    }

    [Guid("E146C08D-F297-49f0-9C1D-733160268A4A")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ResponseFwVersionEx : FwVersion, IParse
    {
        /// <summary>
        /// Device byte that comes before the version parts in the four-byte layout. Unlike the
        /// inherited properties, its setter is public.
        /// </summary>
        private byte device;

        [DispId(50)]
        public byte Device
        {
            get { return device; }
            set { device = value; }
        }

        [DispId(51)]
        public override byte[] FieldINFO
        {
            get { return base.FieldINFO; }
            set
            {
                // Replaces the three-byte decoding. INFO byte 0 is the device and bytes 1 to 3 are
                // version, release and build, so the base class's offsets do not apply here. An
                // INFO shorter than four bytes leaves all four properties unchanged.
                base.FieldINFO = value;
                if (value != null && value.Length >= 4)
                {
                    Device = FieldINFO[0];
                    Version = FieldINFO[1];
                    Release = FieldINFO[2];
                    Build = FieldINFO[3];
                }
            }
        }

        public ResponseFwVersionEx() : base()
        {
            FieldFT = 127;
            FieldFC = new byte[1] { 0x81 };
            FieldPD = new byte[1] { 4 };
            // Set through base, so the setter is skipped and the properties keep their default of
            // zero.
            base.FieldINFO = new byte[4];
        }

        public ResponseFwVersionEx(byte device, byte version, byte release, byte build) : this()
        {
            this.Init(device, version, release, build);
        }

        [DispId(52)]
        public void Init(byte device, byte version, byte release, byte build)
        {
            FieldFT = 127;
            FieldFC = new byte[1] { 0x81 };
            FieldPD = new byte[1] { 4 };

            // The INFO array is written through base so the setter does not decode it; Device and
            // the version parts are then assigned directly.
            base.FieldINFO = new byte[4];
            base.FieldINFO[0] = device;
            base.FieldINFO[1] = version;
            base.FieldINFO[2] = release;
            base.FieldINFO[3] = build;
            Device = device;
            Version = version;
            Release = release;
            Build = build;
        }

        [DispId(53)]
        public new string ToString()
        {
            return "ResponseFwVersionEx";
        }

        [DispId(54)]
        public override IMessage Clone()
        {
            // The new instance's constructor supplies FT 127, FC 0x81 and PD {4}. The copied PD
            // and INFO then replace PD and INFO, and assigning INFO runs the four-byte decoding.
            ResponseFwVersionEx newMessage = new ResponseFwVersionEx();
            byte[] newFT = null;
            if (FieldPD != null)
            {
                newFT = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; ++i)
                {
                    newFT[i] = FieldPD[i];
                }
            }
            newMessage.FieldPD = newFT;
            byte[] newFieldINFO = null;
            if (FieldINFO != null)
            {
                newFieldINFO = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; ++i)
                {
                    newFieldINFO[i] = FieldINFO[i];
                }
            }
            newMessage.FieldINFO = newFieldINFO;

            return newMessage;
        }
    }
    #endregion CID_FW_VERSION Variants Management


    #region EXT_MENU_VOICE Update the current ExtMenu
    [Guid("B382149E-B9D2-4d79-935E-5A8F2124093F")]
    public class ExtMenuVoice : Message, IParse
    {
        /// <summary>
        /// The menu entry values are plain public fields, so changing them does not touch
        /// FieldINFO. Only UpdateFieldINFO, called from Init or InitAsk, writes them back into the
        /// bytes.
        /// </summary>
        [DispId(40)]
        public byte Page;
        [DispId(41)]
        public ushort AbsIndex;
        [DispId(42)]
        public ushort Function;
        /// <summary>
        /// Carried in INFO bytes 5 to 10 as a 48-bit unsigned integer, so any fraction is dropped
        /// when encoding.
        /// </summary>
        [DispId(57)]
        public double Arguments;
        [DispId(43)]
        public ushort TextIndex;
        [DispId(44)]
        public ushort IconIndex;
        [DispId(45)]
        public ushort IconUpperLeftXcoord;
        [DispId(46)]
        public ushort IconUpperLeftYcoord;
        [DispId(47)]
        public ushort UpperLeftTouchAreaX;
        [DispId(48)]
        public ushort UpperLeftTouchAreaY;
        [DispId(49)]
        public ushort TouchAreaWidth;
        [DispId(50)]
        public ushort TouchAreaHeight;
        [DispId(51)]
        public byte PositionIndex;

        [DispId(52)]
        public override byte[] FieldINFO
        {
            get { return base.FieldINFO; }
            set
            {
                base.FieldINFO = value;
                if (value != null)
                {
                    // Two INFO bytes are the ask form, holding only Page and PositionIndex; 28 or
                    // more bytes are the full entry. Any other length (1, or 3 to 27) is stored
                    // but leaves every field unchanged.
                    if (value.Length == 2)
                    {
                        Page = value[0];
                        PositionIndex = value[1];
                    }
                    else if (value.Length >= 28)
                    {
                        Page = value[0];
                        byte[] ba = new byte[2];
                        ba[1] = value[1];
                        ba[0] = value[2];
                        AbsIndex = BitConverter.ToUInt16(ba, 0);
                        ba[1] = value[3];
                        ba[0] = value[4];
                        Function = BitConverter.ToUInt16(ba, 0);
                        // The six Arguments bytes are reversed into the low part of an eight-byte
                        // buffer whose top two bytes are zero, so the result is a non-negative
                        // 48-bit number. For example, bytes 00 00 00 00 01 00 give 256, which is
                        // then converted to double.
                        byte[] ba2 = new byte[8];
                        ba2[7] = 0x00;
                        ba2[6] = 0x00;
                        ba2[5] = value[5];
                        ba2[4] = value[6];
                        ba2[3] = value[7];
                        ba2[2] = value[8];
                        ba2[1] = value[9];
                        ba2[0] = value[10];
                        Arguments = BitConverter.ToInt64(ba2, 0);
                        ba[1] = value[11];
                        ba[0] = value[12];
                        TextIndex = BitConverter.ToUInt16(ba, 0);
                        ba[1] = value[13];
                        ba[0] = value[14];
                        IconIndex = BitConverter.ToUInt16(ba, 0);
                        ba[1] = value[15];
                        ba[0] = value[16];
                        IconUpperLeftXcoord = BitConverter.ToUInt16(ba, 0);
                        ba[1] = value[17];
                        ba[0] = value[18];
                        IconUpperLeftYcoord = BitConverter.ToUInt16(ba, 0);
                        ba[1] = value[19];
                        ba[0] = value[20];
                        UpperLeftTouchAreaX = BitConverter.ToUInt16(ba, 0);
                        ba[1] = value[21];
                        ba[0] = value[22];
                        UpperLeftTouchAreaY = BitConverter.ToUInt16(ba, 0);
                        ba[1] = value[23];
                        ba[0] = value[24];
                        TouchAreaWidth = BitConverter.ToUInt16(ba, 0);
                        ba[1] = value[25];
                        ba[0] = value[26];
                        TouchAreaHeight = BitConverter.ToUInt16(ba, 0);
                        PositionIndex = value[27];
                    }
                }
            }
        }

        public ExtMenuVoice()
            : base()
        {
        }

        /// <summary>
        /// Copy constructor used by Clone. It assigns the source's FT, FC, PD, INFO and FCS through
        /// the properties rather than copying elements as the other Clone methods do. The FieldINFO
        /// assignment runs the setter above, which refills the public fields from the bytes.
        /// </summary>
        protected ExtMenuVoice(
            ExtMenuVoice emv)
            : this()
        {
            FieldFT = emv.FieldFT;
            FieldFC = emv.FieldFC;
            FieldPD = emv.FieldPD;
            FieldINFO = emv.FieldINFO;
            FieldFCS = emv.FieldFCS;
        }

        /// <summary>
        /// Sets every field, then rebuilds INFO and the checksum through UpdateFieldINFO. FieldFT
        /// must already be set because it picks the ask or response layout, and the ask layout also
        /// reads FieldPD.
        /// </summary>
        [DispId(53)]
        public void Init(
            byte page,
            ushort abs_index,
            ushort function,
            double arguments,
            ushort text_index,
            ushort icon_index,
            ushort icon_upper_left_X_coord,
            ushort icon_upper_left_Y_coord,
            ushort upper_left_touch_area_X,
            ushort upper_left_touch_area_Y,
            ushort touch_area_width,
            ushort touch_area_height,
            byte position_index)
        {
            Page = page;

            AbsIndex = abs_index;

            Function = function;

            Arguments = arguments;

            TextIndex = text_index;

            IconIndex = icon_index;

            IconUpperLeftXcoord = icon_upper_left_X_coord;

            IconUpperLeftYcoord = icon_upper_left_Y_coord;

            UpperLeftTouchAreaX = upper_left_touch_area_X;

            UpperLeftTouchAreaY = upper_left_touch_area_Y;

            TouchAreaWidth = touch_area_width;

            TouchAreaHeight = touch_area_height;

            PositionIndex = position_index;

            UpdateFieldINFO();
        }

        /// <summary>
        /// Sets only the two fields the ask layout carries. The other fields keep their previous
        /// values, and they are encoded as well if FieldFT is not 126.
        /// </summary>
        [DispId(54)]
        public void InitAsk(
            byte page,
            byte position_index)
        {
            Page = page;

            PositionIndex = position_index;

            UpdateFieldINFO();
        }

        [DispId(55)]
        public override IMessage Clone()
        {
            return new ExtMenuVoice(this);
        }

        [DispId(56)]
        public new string ToString()
        {
            return "ExtMenuVoice";
        }

        protected void UpdateFieldINFO()
        {
            // FieldFT selects the layout: 126 builds the short ask form, and every other value
            // builds the 28-byte response form. In the ask branch, FieldPD must be non-null with
            // at least one element.
            if (FieldFT == 126) // 126 -> ask
            {
                // FieldPD[0] is widened to ushort through a two-byte buffer with a zero high byte,
                // so on a little-endian host the test is simply FieldPD[0] >= 2. With PD {0}, the
                // ask carries no INFO at all.
                byte[] auxArray = new byte[2];
                auxArray[1] = 0;
                auxArray[0] = FieldPD[0];
                if (BitConverter.ToUInt16(auxArray, 0) >= 2)
                {
                    base.FieldINFO = new byte[2];
                    base.FieldINFO[0] = Page;
                    base.FieldINFO[1] = PositionIndex;
                }
                else
                {
                    base.FieldINFO = null;
                }
            }
            else // 127 -> response
            {
                // Each ushort field is written big-endian, high byte first; for example, AbsIndex
                // 0x1234 becomes bytes 0x12,0x34 at offsets 1 and 2. Writing through base skips
                // the setter's decoding, since the fields already hold these values.
                base.FieldINFO = new byte[28];

                base.FieldINFO[0] = Page;

                base.FieldINFO[1] = (byte)(AbsIndex >> 8);
                base.FieldINFO[2] = (byte)AbsIndex;

                base.FieldINFO[3] = (byte)(Function >> 8);
                base.FieldINFO[4] = (byte)Function;

                // The double is cast to ulong, dropping any fraction, and only its low 48 bits are
                // written. For example, Arguments 256.7 gives 256, stored as 00 00 00 00 01 00.
                base.FieldINFO[5] = (byte)(((ulong)Arguments) >> 40);
                base.FieldINFO[6] = (byte)(((ulong)Arguments) >> 32);
                base.FieldINFO[7] = (byte)(((ulong)Arguments) >> 24);
                base.FieldINFO[8] = (byte)(((ulong)Arguments) >> 16);
                base.FieldINFO[9] = (byte)(((ulong)Arguments) >> 8);
                base.FieldINFO[10] = (byte)((ulong)Arguments);

                base.FieldINFO[11] = (byte)(TextIndex >> 8);
                base.FieldINFO[12] = (byte)TextIndex;

                base.FieldINFO[13] = (byte)(IconIndex >> 8);
                base.FieldINFO[14] = (byte)IconIndex;

                base.FieldINFO[15] = (byte)(IconUpperLeftXcoord >> 8);
                base.FieldINFO[16] = (byte)IconUpperLeftXcoord;

                base.FieldINFO[17] = (byte)(IconUpperLeftYcoord >> 8);
                base.FieldINFO[18] = (byte)IconUpperLeftYcoord;

                base.FieldINFO[19] = (byte)(UpperLeftTouchAreaX >> 8);
                base.FieldINFO[20] = (byte)UpperLeftTouchAreaX;

                base.FieldINFO[21] = (byte)(UpperLeftTouchAreaY >> 8);
                base.FieldINFO[22] = (byte)UpperLeftTouchAreaY;

                base.FieldINFO[23] = (byte)(TouchAreaWidth >> 8);
                base.FieldINFO[24] = (byte)TouchAreaWidth;

                base.FieldINFO[25] = (byte)(TouchAreaHeight >> 8);
                base.FieldINFO[26] = (byte)TouchAreaHeight;

                base.FieldINFO[27] = PositionIndex;
            }
            // Called last, after INFO has been rebuilt by either branch, including the case where
            // the ask branch set it to null.
            base.CalculateFCS();
        }
    }
    #endregion EXT_MENU_VOICE Update the current ExtMenu
}
