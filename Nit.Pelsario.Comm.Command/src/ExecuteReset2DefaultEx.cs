/*
 * Builds the extended execute form of the reset-to-default command. Its PD holds a single type
 * byte, and its INFO defaults to one zero byte. Clone creates an instance through the constructor,
 * so the frame type and function code come from there. It then copies the PD and INFO bytes
 * element by element, so a null PD or INFO on the source becomes null in the copy.
 */
using System;
using Nit.Pelsario.ByteArrayEditor;

namespace Nit.Pelsario.Comm.Command
{
    [System.Runtime.InteropServices.Guid("418E6521-5161-4001-BEE1-46F97CE81736")]
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    public class ExecuteReset2DefaultEx 
        : Reset2Default, IMessage, IParse
    {
        public ExecuteReset2DefaultEx()
        {
            FieldFT = (byte)FTCMDEx.ExecuteFT;
            FieldFC = new byte[] { (byte)FCCMDEx.RESET2DEFAULTFC };
            FieldPD = new byte[] { (byte)TypeParEx.ESCODEREQ };
            // Sets a one-byte INFO of zero. A copy keeps this default only if the source's INFO is
            // copied over it; a source with no INFO yields a copy whose INFO is null.
            FieldINFO = new byte[] { 0 };
        }

        [System.Runtime.InteropServices.DispId(50)]
        public new String ToString()
        {
            return "ExecuteReset2DefaultEx";
        }

        [System.Runtime.InteropServices.DispId(51)]
        public new IMessage Clone()
        {
            ExecuteReset2DefaultEx retVal = new ExecuteReset2DefaultEx();

            byte[] newFieldPD = null;

            if (FieldPD != null)
            {
                newFieldPD = new byte[FieldPD.Length];

                for (int i = 0; i < FieldPD.Length; i++)
                {
                    newFieldPD[i] = FieldPD[i];
                }
            }

            // The copy receives a newly allocated array, or null, instead of the constructor's
            // default PD.
            retVal.FieldPD = newFieldPD;

            byte[] newFieldINFO = null;

            if (FieldINFO != null)
            {
                newFieldINFO = new byte[FieldINFO.Length];

                for (int i = 0; i < FieldINFO.Length; i++)
                {
                    newFieldINFO[i] = FieldINFO[i];
                }
            }

            retVal.FieldINFO = newFieldINFO;

            return retVal;
        }

    }
}
