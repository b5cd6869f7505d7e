#region Namespaces

using System;
using System.Runtime.InteropServices;

#endregion

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// Scs procesor version
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("C809F562-DA48-498e-8BA9-EDC1C04C7EF7")]
    public class ResponseScsProcVersion : ScsProcVersion, IMessage, IParse
    {
        /// <summary>
        /// Default constructor
        /// </summary>
        public ResponseScsProcVersion()
        {
            // Set frame type
            FieldFT = 0x7F;
            // Set frame code
            FieldFC = new byte[1] { 0x85 };
            // Set format
            FieldPD = new byte[] { 3 };

            FieldINFO = new byte[3];
        }

        /// <summary>
        /// Full dependency constructor
        /// </summary>
        /// <param name="version"></param>
        /// <param name="release"></param>
        /// <param name="build"></param>
        public ResponseScsProcVersion(byte version, byte release, byte build)
            : this()
        {
            Init(version, release, build);
        }

        /// <summary>
        /// Initialize given an incomming message
        /// </summary>
        /// <param name="version"></param>
        /// <param name="release"></param>
        /// <param name="build"></param>
        [DispId(50)]
        public void Init(byte version, byte release, byte build)
        {
            // Set frame code
            FieldFC = new byte[1] { 0x85 };
            // Set format
            FieldPD = new byte[] { 3 };
            // Prepare INFO
            FieldINFO = new byte[] { version, release, build };

            Version = version;
            Release = release;
            Build = build;
        }

        /// <summary>
        /// Convert message to string
        /// </summary>
        /// <returns></returns>
        [DispId(51)]
        public new string ToString()
        {
            return "ResponseScsProcVersion";
        }

        /// <summary>
        /// Clone object
        /// </summary>
        /// <returns></returns>
        [DispId(52)]
        public IMessage Clone()
        {
            ResponseScsProcVersion clone = new ResponseScsProcVersion();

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
