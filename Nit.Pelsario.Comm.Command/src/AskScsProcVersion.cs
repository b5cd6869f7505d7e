/*
 * Builds the request frame for the processor version. The constructor sets frame type 0x7E, the
 * single-byte frame code 0x85 and a one-byte packet description of zero, and it leaves INFO unset.
 * Clone returns a fresh instance that holds its own copies of the PD and INFO arrays, so changing
 * the clone leaves this message untouched.
 */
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
    [Guid("79D85962-2128-424e-9637-73A5827C6EE4")]
    public class AskScsProcVersion : ScsProcVersion, IMessage, IParse
    {
        /// <summary>
        /// Default constructor
        /// </summary>
        public AskScsProcVersion()
        {
            // Set frame type
            FieldFT = 0x7E;
            // Set frame code
            FieldFC = new byte[1] { 0x85 };
            // Set packet description
            FieldPD = new byte[] { 0 };
        }

        /// <summary>
        /// Convert message to string
        /// </summary>
        /// <returns></returns>
        [DispId(50)]
        public new string ToString()
        {
            return "AskScsProcVersion";
        }

        /// <summary>
        /// Clone object
        /// </summary>
        /// <returns></returns>
        [DispId(51)]
        public IMessage Clone()
        {
            // The frame type and code come from the new instance's constructor. Only PD and INFO
            // are copied from this one.
            AskScsProcVersion clone = new AskScsProcVersion();

            byte[] bytes = null;

            // A null PD stays null in the clone and replaces the constructor's { 0 }.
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

            // This goes through the ScsProcVersion setter, so an INFO of three or more bytes also
            // sets the clone's Version, Release and Build.
            clone.FieldINFO = bytes;

            return clone;
        }
    }
}
