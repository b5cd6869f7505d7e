/*
 * Builds the execute form of the reset-to-default command. Its PD is a single empty-message byte,
 * and its INFO is left as the base leaves it. Clone creates a fresh instance, so the copy's frame
 * type and function code come from the constructor. It then copies the PD and INFO bytes, keeping
 * a null array as null.
 */
using System;
using Nit.Pelsario.ByteArrayEditor;

namespace Nit.Pelsario.Comm.Command
{
    [System.Runtime.InteropServices.Guid("D7DE3337-83F9-44d8-A35A-6BBF9C0FFAF5")]
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    public class ExecuteReset2Default 
        : Reset2Default, IMessage, IParse
    {
        public ExecuteReset2Default()
        {
            // Uses the command-side execute frame type, whereas the textual execute messages take
            // theirs from the response-side enum.
            FieldFT = (byte)FTCMDEx.ExecuteFT;
            FieldFC = new byte[] { (byte)FCCMDEx.RESET2DEFAULTFC };
            FieldPD = new byte[] { (byte)TypeParEx.MSGEMPTY };
        }

        [System.Runtime.InteropServices.DispId(50)]
        public new String ToString()
        {
            return "ExecuteReset2Default";
        }

        [System.Runtime.InteropServices.DispId(51)]
        public new IMessage Clone()
        {
            ExecuteReset2Default retVal = new ExecuteReset2Default();

            byte[] newFieldPD = null;

            if (FieldPD != null)
            {
                newFieldPD = new byte[FieldPD.Length];

                for (int i = 0; i < FieldPD.Length; i++)
                {
                    newFieldPD[i] = FieldPD[i];
                }
            }

            // The copy receives a newly allocated array, or null when the source has no PD.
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

            // Reset2Default declares no FieldINFO, so this assignment stores the bytes through
            // Message's property without further parsing here.
            retVal.FieldINFO = newFieldINFO;

            return retVal;
        }

    }
}
