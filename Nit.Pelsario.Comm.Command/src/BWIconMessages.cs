/*
 * Builds black and white icon frames: a small form (FC 106) whose width and height take one byte
 * each, a big form (FC 0x6E) whose width and height take two bytes each, and an Ask frame for the
 * big icon. Each Response class has an Execute subclass that only switches FT. The Response
 * constructors lay out INFO as a header followed by the bitmap, with 16-bit values high byte
 * first. They write PD as the data-page marker 5 followed by INFO's length in two bytes. Each
 * Clone makes a new instance of its own class with dummy arguments, which sets FT and FC, then
 * replaces PD and INFO with copies.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// Black and white icon (FC 106) as data page: INFO = index (16 bit), width, height, bitmap.
    /// </summary>
    [Guid("3D7A1F08-C25E-4B96-A0D3-6E48B91C2F75")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ResponseBWIcon : BWIcon, IMessage, IParse
    {
        public ResponseBWIcon(ushort iconProgressiveIndex, byte widthPixel, byte heightPixel, byte[] bitmapArray)
        {
            // A null bitmap gives a header-only INFO of 4 bytes, so PD then states a length of 4.
            int bitmapLength = bitmapArray == null ? 0 : bitmapArray.Length;
            byte[] info = new byte[4 + bitmapLength];
            // The index goes high byte first: 0x0102 gives info[0] = 0x01 and info[1] = 0x02.
            info[0] = (byte)(iconProgressiveIndex >> 8);
            info[1] = (byte)iconProgressiveIndex;
            info[2] = widthPixel;
            info[3] = heightPixel;
            if (bitmapLength > 0)
                Array.Copy(bitmapArray, 0, info, 4, bitmapLength);
            FieldFT = Message.RESPONSE;
            FieldFC = new byte[] { 106 };
            // PD[0] = 5 marks a data page, and the next two bytes are INFO's length, high byte
            // first. An 8x8 icon with 8 bitmap bytes has 12 INFO bytes, so PD is 05 00 0C. Only
            // the low 16 bits of the length are kept.
            FieldPD = new byte[] { 5, (byte)(info.Length >> 8), (byte)info.Length };
            FieldINFO = info;
            BitmapArray = bitmapArray;
        }

        [DispId(50)]
        new public string ToString()
        {
            return "ResponseBWIcon";
        }

        [DispId(51)]
        public override IMessage Clone()
        {
            // The dummy arguments only set FT and FC; PD and INFO are then replaced by copies, so
            // the clone shares neither array with this frame.
            ResponseBWIcon message = new ResponseBWIcon(0, 0, 0, null);
            message.FieldPD = FieldPD == null ? null : (byte[])FieldPD.Clone();
            message.FieldINFO = FieldINFO == null ? null : (byte[])FieldINFO.Clone();
            return message;
        }
    }

    [Guid("84B2E6C1-9F07-4D3A-B5E8-17C0A2D94F6B")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ExecuteBWIcon : ResponseBWIcon, IMessage, IParse
    {
        public ExecuteBWIcon(ushort iconProgressiveIndex, byte widthPixel, byte heightPixel, byte[] bitmapArray)
            : base(iconProgressiveIndex, widthPixel, heightPixel, bitmapArray)
        {
            // Runs after the base constructor, so the frame keeps the base's FC, PD and INFO and
            // only FT changes to Execute.
            FieldFT = Message.EXECUTE;
        }

        [DispId(52)]
        new public string ToString()
        {
            return "ExecuteBWIcon";
        }

        [DispId(53)]
        public override IMessage Clone()
        {
            // Built as ExecuteBWIcon so the clone keeps the Execute FT; the base Clone would build
            // a ResponseBWIcon.
            ExecuteBWIcon message = new ExecuteBWIcon(0, 0, 0, null);
            message.FieldPD = FieldPD == null ? null : (byte[])FieldPD.Clone();
            message.FieldINFO = FieldINFO == null ? null : (byte[])FieldINFO.Clone();
            return message;
        }
    }

    /// <summary>
    /// Big black and white icon (FC 0x6E) as data page: INFO = index, width, height (16 bit each, big endian), bitmap.
    /// </summary>
    [Guid("F15C8A3E-2B69-4E07-9D4A-C83E7B0162DA")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class AskBWIconBig : Message, IMessage, IParse
    {
        public AskBWIconBig()
        {
            FieldFT = Message.ASK;
            FieldFC = new byte[] { 0x6E };
            // PD 0x00 and no INFO: the ask carries no data.
            FieldPD = new byte[] { 0x00 };
        }

        [DispId(50)]
        public override string ToString()
        {
            return "AskBWIconBig";
        }

        [DispId(51)]
        public override IMessage Clone()
        {
            AskBWIconBig message = new AskBWIconBig();
            message.FieldPD = FieldPD == null ? null : (byte[])FieldPD.Clone();
            message.FieldINFO = FieldINFO == null ? null : (byte[])FieldINFO.Clone();
            return message;
        }
    }

    [Guid("5A0E94D7-6C13-4B28-AF75-E2D1083B9C46")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ResponseBWIconBig : Message, IMessage, IParse
    {
        public ResponseBWIconBig(ushort iconProgressiveIndex, ushort widthPixel, ushort heightPixel, byte[] bitmapArray)
        {
            int bitmapLength = bitmapArray == null ? 0 : bitmapArray.Length;
            // The header is 6 bytes here, two more than for the small icon, because width and
            // height take two bytes each.
            byte[] info = new byte[6 + bitmapLength];
            info[0] = (byte)(iconProgressiveIndex >> 8);
            info[1] = (byte)iconProgressiveIndex;
            // A 320x240 icon gives info[2..5] = 01 40 00 F0.
            info[2] = (byte)(widthPixel >> 8);
            info[3] = (byte)widthPixel;
            info[4] = (byte)(heightPixel >> 8);
            info[5] = (byte)heightPixel;
            if (bitmapLength > 0)
                Array.Copy(bitmapArray, 0, info, 6, bitmapLength);
            FieldFT = Message.RESPONSE;
            FieldFC = new byte[] { 0x6E };
            // Same data-page PD as the small icon: a 320x240 icon with 9600 bitmap bytes has 9606
            // INFO bytes, giving PD 05 25 86.
            FieldPD = new byte[] { 5, (byte)(info.Length >> 8), (byte)info.Length };
            FieldINFO = info;
        }

        [DispId(50)]
        public override string ToString()
        {
            return "ResponseBWIconBig";
        }

        [DispId(51)]
        public override IMessage Clone()
        {
            // The zeros only supply FT and FC; PD and INFO are then copied over.
            ResponseBWIconBig message = new ResponseBWIconBig(0, 0, 0, null);
            message.FieldPD = FieldPD == null ? null : (byte[])FieldPD.Clone();
            message.FieldINFO = FieldINFO == null ? null : (byte[])FieldINFO.Clone();
            return message;
        }
    }

    [Guid("C7392B5F-84E0-4A1D-9E6C-0B5F2A87D313")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ExecuteBWIconBig : ResponseBWIconBig, IMessage, IParse
    {
        public ExecuteBWIconBig(ushort iconProgressiveIndex, ushort widthPixel, ushort heightPixel, byte[] bitmapArray)
            : base(iconProgressiveIndex, widthPixel, heightPixel, bitmapArray)
        {
            // Only FT differs from ResponseBWIconBig; FC, PD and INFO come from the base
            // constructor.
            FieldFT = Message.EXECUTE;
        }

        [DispId(52)]
        public override string ToString()
        {
            return "ExecuteBWIconBig";
        }

        [DispId(53)]
        public override IMessage Clone()
        {
            ExecuteBWIconBig message = new ExecuteBWIconBig(0, 0, 0, null);
            message.FieldPD = FieldPD == null ? null : (byte[])FieldPD.Clone();
            message.FieldINFO = FieldINFO == null ? null : (byte[])FieldINFO.Clone();
            return message;
        }
    }
}
