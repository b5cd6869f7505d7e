/*
 * Builds a key-parameter request that carries no further data. The constructor sets the frame
 * type, the function code and a one-byte empty parameter descriptor, and leaves INFO as the base
 * leaves it. Clone creates a new instance through that constructor and copies only the PD and INFO
 * bytes, so a copy's frame type and function code come from the constructor.
 */
using System;
using Nit.Pelsario.ByteArrayEditor;

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// AutoDual exposes the class to COM through a dual interface; the Guid and the DispId values
    /// on the members fix its COM identity and dispatch ids.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Runtime.InteropServices.Guid("C1C36BFD-B136-413b-A34A-276AECA1A226")]
    public class AskKeyPar
        : KeyPar, IMessage, IParse
    {
        public AskKeyPar()
        {
            FieldFT = (byte)FTCMDEx.PrintFT;
            FieldFC = new byte[] { (byte)FCCMDEx.KEYPARFC };
            FieldPD = new byte[] { (byte)TypeParEx.MSGEMPTY };
        }

        [System.Runtime.InteropServices.DispId(50)]
        public new String ToString()
        {
            return "AskKeyPar";
        }

        [System.Runtime.InteropServices.DispId(51)]
        public new IMessage Clone()
        {
            AskKeyPar retVal = new AskKeyPar();

            byte[] newFieldPD = null;

            if (FieldPD != null)
            {
                newFieldPD = new byte[FieldPD.Length];

                for (int i = 0; i < FieldPD.Length; i++)
                {
                    newFieldPD[i] = FieldPD[i];
                }
            }

            // A null PD on the source replaces the constructor's default in the copy, so the copy
            // has no PD.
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

            // AskKeyPar declares no FieldINFO of its own, so this runs KeyPar's setter. That
            // setter fills KO_Progr, KPar and KVal only when the copied INFO has at least three
            // bytes.
            retVal.FieldINFO = newFieldINFO;

            return retVal;
        }

    }
}
