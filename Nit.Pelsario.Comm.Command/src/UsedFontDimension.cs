/*
 * Frames for the used font dimension, FC 0x68: an Ask with no data and a Response carrying one
 * byte. The shared base decodes INFO[0] into IncreasingValues whenever INFO is set through its
 * FieldINFO. This keeps that property in step with the frame in the constructors and in Clone.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// Used font dimension (FC 0x68): INFO[0] = IncreasingValues.
    /// </summary>
    [Guid("6C0D8E47-5A1B-4F63-9E2D-3B7A41C58D10")]
    public class UsedFontDimension : Message, IMessage, IParse
    {
        private byte _increasingValues;

        [DispId(40)]
        public byte IncreasingValues
        {
            get { return _increasingValues; }
            internal set { _increasingValues = value; }
        }

        [DispId(41)]
        public new byte[] FieldINFO
        {
            get { return base.FieldINFO; }
            set
            {
                base.FieldINFO = value;
                // A null or empty INFO is stored but leaves IncreasingValues unchanged.
                if (value != null && value.Length >= 1)
                    IncreasingValues = value[0];
            }
        }

        [DispId(42)]
        public override string ToString()
        {
            return "UsedFontDimension";
        }
    }

    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("1E5B7C92-0D34-4A8F-B6E1-92C4D7A3F528")]
    public class AskUsedFontDimension : UsedFontDimension, IMessage, IParse
    {
        public AskUsedFontDimension()
        {
            FieldFT = 0x7E;
            FieldFC = new byte[] { 0x68 };
            // PD 0x00 and no INFO: the ask carries no data.
            FieldPD = new byte[] { 0x00 };
        }

        [DispId(50)]
        public override string ToString()
        {
            return "AskUsedFontDimension";
        }

        [DispId(51)]
        public new IMessage Clone()
        {
            // The new instance restores FT and FC; PD and INFO are copied, so no array is shared.
            AskUsedFontDimension message = new AskUsedFontDimension();
            message.FieldPD = FieldPD == null ? null : (byte[])FieldPD.Clone();
            message.FieldINFO = FieldINFO == null ? null : (byte[])FieldINFO.Clone();
            return message;
        }
    }

    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("A9F3260B-7C45-4E1D-8B02-5D6E9F1A7C34")]
    public class ResponseUsedFontDimension : UsedFontDimension, IMessage, IParse
    {
        public ResponseUsedFontDimension(byte increasingValues)
        {
            FieldFT = 0x7F;
            FieldFC = new byte[] { 0x68 };
            // PD[0] = 1 counts the single INFO byte.
            FieldPD = new byte[] { 0x01 };
            // Assigned through the base's FieldINFO, so IncreasingValues is set too: passing 3
            // gives INFO {3} and IncreasingValues 3.
            FieldINFO = new byte[] { increasingValues };
        }

        [DispId(50)]
        public override string ToString()
        {
            return "ResponseUsedFontDimension";
        }

        [DispId(51)]
        public new IMessage Clone()
        {
            // The dummy 0 only supplies FT and FC. The copied INFO then goes through FieldINFO, so
            // the clone's IncreasingValues matches this frame.
            ResponseUsedFontDimension message = new ResponseUsedFontDimension(0);
            message.FieldPD = FieldPD == null ? null : (byte[])FieldPD.Clone();
            message.FieldINFO = FieldINFO == null ? null : (byte[])FieldINFO.Clone();
            return message;
        }
    }
}
