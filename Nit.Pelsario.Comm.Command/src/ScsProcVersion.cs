/*
 * Base for processor-version messages. It keeps version, release and build bytes, and the INFO
 * setter fills them from the first three INFO bytes. The setters are internal, so outside the
 * assembly these values change only when INFO is assigned. Subclasses that use a different layout
 * hide FieldINFO with their own parsing. Clone copies PD and INFO into a new ScsProcVersion and
 * does not carry over the frame type, code or FCS.
 */
#region Namespaces

using System;
using System.Runtime.InteropServices;

#endregion

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// Scs processor version
    /// </summary>
    [Guid("9DB3DABD-1798-4e5d-8C97-C2B93EF77693")]
    public class ScsProcVersion : Message, IMessage, IParse
    {
        /// <summary>
        /// These back Version, Release and Build. They stay zero until INFO or a subclass's Init
        /// sets them.
        /// </summary>
        byte _ver;
        byte _rel;
        byte _bld;

        /// <summary>
        /// Version number
        /// </summary>
        [DispId(40)]
        public byte Version
        {
            get { return _ver; }
            internal set { _ver = value; }
        }

        /// <summary>
        /// Release number
        /// </summary>
        [DispId(41)]
        public byte Release
        {
            get { return _rel; }
            internal set { _rel = value; }
        }

        /// <summary>
        /// Build number
        /// </summary>
        [DispId(42)]
        public byte Build
        {
            get { return _bld; }
            internal set { _bld = value; }
        }

        /// <summary>
        /// Field info
        /// </summary>
        [DispId(43)]
        public new byte[] FieldINFO
        {
            get { return base.FieldINFO; }
            set
            {
                base.FieldINFO = value;

                // A null or short INFO is still stored, but the three bytes keep their old values.
                // For example, { 1, 4 } changes none of them, while { 2, 5, 17 } gives Version 2,
                // Release 5 and Build 17. Bytes after index 2 are ignored.
                if ((value != null) && (value.Length >= 3))
                {
                    // Updates firmware identification
                    Version = FieldINFO[0];
                    Release = FieldINFO[1];
                    Build = FieldINFO[2];
                }
            }
        }

        /// <summary>
        /// Default constructor
        /// </summary>
        public ScsProcVersion()
        {
        }

        /// <summary>
        /// Convert message to string
        /// </summary>
        /// <returns></returns>
        [DispId(44)]
        public new string ToString()
        {
            return "ScsProcVersion";
        }

        /// <summary>
        /// Clone object
        /// </summary>
        /// <returns></returns>
        [DispId(45)]
        public IMessage Clone()
        {
            // The parameterless constructor sets no type or code, so the clone holds only the PD
            // and INFO copied below.
            ScsProcVersion clone = new ScsProcVersion();

            byte[] bytes = null;

            if (FieldPD != null)
            {
                bytes = new byte[FieldPD.Length];

                for (int i = 0; i < FieldPD.Length; i++) bytes[i] = FieldPD[i];
            }

            // A null PD stays null in the clone.
            clone.FieldPD = bytes;

            bytes = null;

            if (FieldINFO != null)
            {
                bytes = new byte[FieldINFO.Length];

                for (int i = 0; i < FieldINFO.Length; i++) bytes[i] = FieldINFO[i];
            }

            // The property setter parses the copied bytes again, so the clone's Version, Release
            // and Build match this instance whenever INFO has at least three bytes.
            clone.FieldINFO = bytes;

            return clone;
        }
    }
}
