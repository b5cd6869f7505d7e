/*
 * Builds and parses the big-matrix color-icon load, both the command sent with code 0x7D and the
 * response with code 0x7F, each with CID 0x70. Init writes a six-byte header (icon index, width,
 * height, each 16-bit high byte first) followed by the bitmap into the INFO field, and sets the
 * inherited properties to match. The FieldINFO setter runs the other way, decoding those
 * properties from raw bytes. FieldPD holds 0x05 followed by a 16-bit length computed as
 * width×height×3+6. Clone builds a fresh instance and copies FieldPD and FieldINFO byte by byte,
 * so the copy decodes its own properties.
 */
using System;
using System.Web;

using Nit.Pelsario.Comm;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// Response of the icon color load command
    /// Response CODE: 0x7F
    /// Response CID: 0x70
    /// For Bigmatrix
    /// </summary>
    [Guid("EEEDA868-98FA-432d-A109-74EC25B7EC2D")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ResponseColorIconRGBBig : ColorIconRGBBig, IMessage, IParse
    {
        #region FACTORY

        /// <summary>
        /// Initialization of the message
        /// </summary>
        public ResponseColorIconRGBBig()
        {
            // 0x7F marks this as a response; the CID 0x70 is shared with the execute command
            // below, so FieldFT alone tells the two apart.
            FieldFT = 0x7F;
            FieldFC = new byte[] { 0x70 };
            // The default FieldPD carries a zero length until Init rewrites its last two bytes
            // from the icon size.
            FieldPD = new byte[] { 0x05, 0x00, 0x00 };
        }

        /// <summary>
        /// Initialization of the message
        /// </summary>
        public ResponseColorIconRGBBig(UInt16 iconProgressiveIndex, UInt16 widthPixel, UInt16 heightPixel, byte[] bitmapArray)
            : this()
        {
            // Casting UInt16 to Int16 keeps the same 16 bits, so values above 32767 go negative
            // here but still serialize to the same bytes; 40000 becomes -25536 and is written as
            // 0x9C 0x40.
            Init((Int16)iconProgressiveIndex, (Int16)widthPixel, (Int16)heightPixel, ref bitmapArray);
        }

        /// <summary>
        /// Initialization of the message
        /// </summary>
        [DispId(50)]
        public new void Init(Int16 iconProgressiveIndex, Int16 widthPixel, Int16 heightPixel, ref byte[] bitmapArray)
        {
            long bitmapArrayLength = 0;
            // The product is computed in int: three bytes per pixel plus the six header bytes, so
            // a 16×16 icon gives 16*16*3+6 = 774.
            long param = (long)((widthPixel * heightPixel * 3) + 6);
            // A null bitmap leaves the length at zero, so INFO is just the six-byte header.
            if (bitmapArray != null) bitmapArrayLength = bitmapArray.Length;
            // Only the low 16 bits of param are written, high byte first: 774 = 0x0306 gives
            // {0x05, 0x03, 0x06}. The length comes from the dimensions, not from bitmapArray, so
            // the two agree only when the caller passes width×height×3 bytes.
            FieldPD = new byte[] { 0x05, (byte)(param >> 8), (byte)param };
            var serialization = new byte[6 + bitmapArrayLength];
            // Each 16-bit value goes out high byte first; a right shift on a negative Int16 still
            // leaves the right high byte after the cast to byte.
            serialization[0] = (byte)(iconProgressiveIndex >> 8);
            serialization[1] = (byte)iconProgressiveIndex;
            serialization[2] = (byte)(widthPixel >> 8);
            serialization[3] = (byte)widthPixel;
            serialization[4] = (byte)(heightPixel >> 8);
            serialization[5] = (byte)heightPixel;
            for (int i = 0; i < bitmapArrayLength; i++) serialization[6 + i] = bitmapArray[i];
            // Writing base.FieldINFO skips this class's decoding setter, so the properties are set
            // directly just below instead.
            base.FieldINFO = serialization;
            IconProgressiveIndex = iconProgressiveIndex;
            WidthPixel = widthPixel;
            HeightPixel = heightPixel;
            BitmapArray = bitmapArray;
        }

        /// <summary>
        /// The additional information
        /// </summary>
        [DispId(51)]
        public new byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                // The raw bytes are stored first, whatever their length; the properties are
                // refreshed only for six or more bytes, so shorter input leaves their previous
                // values in place.
                base.FieldINFO = value;
                if (value != null && value.Length >= 6)
                {
                    // Each pair is swapped into this buffer because the wire order is high byte
                    // first while BitConverter reads in machine order; on a little-endian machine
                    // bytes 0x00 0x10 give 16.
                    var serialization = new byte[] { 0, 0 };
                    serialization[1] = FieldINFO[0];
                    serialization[0] = FieldINFO[1];
                    IconProgressiveIndex = BitConverter.ToInt16(serialization, 0);
                    serialization[1] = FieldINFO[2];
                    serialization[0] = FieldINFO[3];
                    WidthPixel = BitConverter.ToInt16(serialization, 0);
                    serialization[1] = FieldINFO[4];
                    serialization[0] = FieldINFO[5];
                    HeightPixel = BitConverter.ToInt16(serialization, 0);
                    // Everything after the header becomes the bitmap; exactly six bytes gives an
                    // empty array, not null.
                    BitmapArray = new byte[FieldINFO.Length - 6];
                    for (var i = 6; i < FieldINFO.Length; i++)
                    {
                        BitmapArray[i - 6] = FieldINFO[i];
                    }
                }
            }
        }

        #endregion

        #region IParse - IMessage - ToString - Clone

        /// <summary>
        /// Retrieve a string that represents the current message
        /// </summary>
        [DispId(52)]
        public new string ToString()
        {
            return "ResponseColorIconRGBBig";
        }

        /// <summary>
        /// Creates a new message that is a copy of the current message
        /// </summary>
        [DispId(53)]
        public new IMessage Clone()
        {
            // The new instance takes FieldFT and FieldFC from its constructor; only FieldPD and
            // FieldINFO are copied from this one.
            var message = new ResponseColorIconRGBBig();
            byte[] packetData = null;
            if (FieldPD != null)
            {
                packetData = new byte[FieldPD.Length];
                for (var i = 0; i < FieldPD.Length; i++)
                {
                    packetData[i] = FieldPD[i];
                }
            }
            message.FieldPD = packetData;

            // Copying into a fresh array and assigning it through this class's FieldINFO setter
            // makes the clone decode its own header and bitmap, without holding the source's
            // array.
            byte[] fieldINFO = null;
            if (FieldINFO != null)
            {
                fieldINFO = new byte[FieldINFO.Length];
                for (var i = 0; i < FieldINFO.Length; i++)
                {
                    fieldINFO[i] = FieldINFO[i];
                }
            }
            message.FieldINFO = fieldINFO;
            return message;
        }

        #endregion
    }

    /// <summary>
    /// Execute the color icon RGB Big command
    /// Command CODE: 0x7D
    /// Command CID: 0x70
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("D0605008-D4C6-4f9f-B00F-E42D2B0C4177")]
    public class ExecuteColorIconRGBBig : ColorIconRGBBig, IMessage, IParse
    {
        #region FACTORY

        /// <summary>
        /// Initialization of the message
        /// </summary>
        public ExecuteColorIconRGBBig()
        {
            // Same layout as the response above, with 0x7D marking the command sent to the device.
            FieldFT = 0x7D;
            FieldFC = new byte[] { 0x70 };
            FieldPD = new byte[] { 0x05, 0x00, 0x00 };
        }

        /// <summary>
        /// Initialization of the message
        /// </summary>
        public ExecuteColorIconRGBBig(UInt16 iconProgressiveIndex, UInt16 widthPixel, UInt16 heightPixel, byte[] bitmapArray)
            : this()
        {
            Init((Int16)iconProgressiveIndex, (Int16)widthPixel, (Int16)heightPixel, ref bitmapArray);
        }

        /// <summary>
        /// Builds INFO and FieldPD exactly as the response's Init does: six header bytes high byte
        /// first, then the bitmap, with the declared length taken from width×height×3+6.
        /// </summary>
        [DispId(50)]
        public new void Init(Int16 iconProgressiveIndex, Int16 widthPixel, Int16 heightPixel, ref byte[] bitmapArray)
        {
            long bitmapArrayLength = 0;
            long param = (long)((widthPixel * heightPixel * 3) + 6);
            if (bitmapArray != null) bitmapArrayLength = bitmapArray.Length;
            FieldPD = new byte[] { 0x05, (byte)(param >> 8), (byte)param };
            var serialization = new byte[6 + bitmapArrayLength];
            serialization[0] = (byte)(iconProgressiveIndex >> 8);
            serialization[1] = (byte)iconProgressiveIndex;
            serialization[2] = (byte)(widthPixel >> 8);
            serialization[3] = (byte)widthPixel;
            serialization[4] = (byte)(heightPixel >> 8);
            serialization[5] = (byte)heightPixel;
            for (int i = 0; i < bitmapArrayLength; i++) serialization[6 + i] = bitmapArray[i];
            base.FieldINFO = serialization;
            IconProgressiveIndex = iconProgressiveIndex;
            WidthPixel = widthPixel;
            HeightPixel = heightPixel;
            BitmapArray = bitmapArray;
        }

        /// <summary>
        /// The additional information
        /// </summary>
        [DispId(51)]
        public new byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                // As in the response, input under six bytes is stored but leaves the decoded
                // properties unchanged.
                base.FieldINFO = value;
                if (value != null && value.Length >= 6)
                {
                    var serialization = new byte[] { 0, 0 };
                    serialization[1] = FieldINFO[0];
                    serialization[0] = FieldINFO[1];
                    IconProgressiveIndex = BitConverter.ToInt16(serialization, 0);
                    serialization[1] = FieldINFO[2];
                    serialization[0] = FieldINFO[3];
                    WidthPixel = BitConverter.ToInt16(serialization, 0);
                    serialization[1] = FieldINFO[4];
                    serialization[0] = FieldINFO[5];
                    HeightPixel = BitConverter.ToInt16(serialization, 0);
                    BitmapArray = new byte[FieldINFO.Length - 6];
                    for (var i = 6; i < FieldINFO.Length; i++)
                    {
                        BitmapArray[i - 6] = FieldINFO[i];
                    }
                }
            }
        }

        #endregion

        #region IParse - IMessage - ToString - Clone

        /// <summary>
        /// Retrieve a string that represents the current message
        /// </summary>
        [DispId(52)]
        public new string ToString()
        {
            return "ExecuteColorIconRGBBig";
        }

        /// <summary>
        /// Creates a new message that is a copy of the current message
        /// </summary>
        [DispId(53)]
        public new IMessage Clone()
        {
            // The copy is an ExecuteColorIconRGBBig, so its constructor sets FieldFT to 0x7D
            // before the fields are copied.
            var message = new ExecuteColorIconRGBBig();
            byte[] packetData = null;
            if (FieldPD != null)
            {
                packetData = new byte[FieldPD.Length];
                for (var i = 0; i < FieldPD.Length; i++)
                {
                    packetData[i] = FieldPD[i];
                }
            }
            message.FieldPD = packetData;

            byte[] fieldINFO = null;
            if (FieldINFO != null)
            {
                fieldINFO = new byte[FieldINFO.Length];
                for (var i = 0; i < FieldINFO.Length; i++)
                {
                    fieldINFO[i] = FieldINFO[i];
                }
            }
            message.FieldINFO = fieldINFO;
            return message;
        }

        #endregion
    }
}
