#region Namespaces

using System;
using System.Runtime.InteropServices;

#endregion

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// Scs procesor version ex
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("99F7D8C1-CED4-4729-84F7-856F67B4C70E")]
    public class ResponseScsProcVersionEx : ScsProcVersion, IMessage, IParse
    {
        byte _dev;

        /// <summary>
        /// Number of the receiver, speaker or antenna with undefined version
        /// </summary>
        /// <remarks>
        /// If 0 the predominant object for this command is the microprocessor.
        /// </remarks>
        [DispId(50)]
        public byte Device
        {
            get { return _dev; }
            set { _dev = value; }
        }

        /// <summary>
        /// Field INFO
        /// </summary>
        [DispId(51)]
        public new byte[] FieldINFO
        {
            get { return base.FieldINFO; }
            set
            {
                base.FieldINFO = value;

                if ((value != null) && (value.Length >= 4))
                {
                    Device = FieldINFO[0];
                    Version = FieldINFO[1];
                    Release = FieldINFO[2];
                    Build = FieldINFO[3];
                }
            }
        }

        /// <summary>
        /// Default constructor
        /// </summary>
        public ResponseScsProcVersionEx()
        {
            // Set frame type
            FieldFT = 0x7F;
            // Set frame code
            FieldFC = new byte[1] { 0x85 };
            // Set format
            FieldPD = new byte[] { 4 };

            base.FieldINFO = new byte[4];
        }

        /// <summary>
        /// Full dependency constructor
        /// </summary>
        /// <param name="device"></param>
        /// <param name="version"></param>
        /// <param name="release"></param>
        /// <param name="build"></param>
        public ResponseScsProcVersionEx(byte device, byte version, byte release, byte build)
            : this()
        {
            Init(device, version, release, build);
        }

        /// <summary>
        /// Initialize given an incomming message
        /// </summary>
        /// <param name="device"></param>
        /// <param name="version"></param>
        /// <param name="release"></param>
        /// <param name="build"></param>
        [DispId(52)]
        public void Init(byte device, byte version, byte release, byte build)
        {
            // Set frame code
            FieldFC = new byte[1] { 0x85 };
            // Set format
            FieldPD = new byte[] { 4 };
            // Prepare INFO
            base.FieldINFO = new byte[] { device, version, release, build };

            Device = device;
            Version = version;
            Release = release;
            Build = build;
        }

        /// <summary>
        /// Convert message to string
        /// </summary>
        /// <returns></returns>
        [DispId(53)]
        public new string ToString()
        {
            return "ResponseScsProcVersionEx";
        }

        /// <summary>
        /// Clone object
        /// </summary>
        /// <returns></returns>
        [DispId(54)]
        public IMessage Clone()
        {
            ResponseScsProcVersionEx clone = new ResponseScsProcVersionEx();

            byte[] bytes = null;

            if (FieldPD != null)
            {
                bytes = new byte[FieldPD.Length];

                for (int i = 0; i < FieldPD.Length; i++) bytes[i] = FieldPD[i];
            }

            clone.FieldPD = bytes;

            bytes = null;

            if (FieldINFO != null)
            {
                bytes = new byte[FieldINFO.Length];

                for (int i = 0; i < FieldINFO.Length; i++) bytes[i] = FieldINFO[i];
            }

            clone.FieldINFO = bytes;

            return clone;
        }
    }
}
