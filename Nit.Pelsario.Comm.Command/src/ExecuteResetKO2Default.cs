/*
 * Builds the Execute frame that resets key objects to their defaults: FT 0x7D, FC 0x05, and PD 0
 * with no INFO, so it carries no data.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// Resets the key objects to their defaults (FC 0x05, no INFO).
    /// </summary>
    [Guid("2E8D4C61-B0F7-4593-A1C8-764E3D9B05FA")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ExecuteResetKO2Default : Reset2Default, IMessage, IParse
    {
        public ExecuteResetKO2Default()
        {
            FieldFT = 0x7D;
            FieldFC = new byte[] { 0x05 };
            FieldPD = new byte[] { 0x00 };
        }

        [DispId(50)]
        public new string ToString()
        {
            return "ExecuteResetKO2Default";
        }

        [DispId(51)]
        public new IMessage Clone()
        {
            // The constructor restores FT and FC; PD and INFO are then copied, so the clone shares
            // no array with this frame.
            ExecuteResetKO2Default message = new ExecuteResetKO2Default();
            message.FieldPD = FieldPD == null ? null : (byte[])FieldPD.Clone();
            message.FieldINFO = FieldINFO == null ? null : (byte[])FieldINFO.Clone();
            return message;
        }
    }
}
