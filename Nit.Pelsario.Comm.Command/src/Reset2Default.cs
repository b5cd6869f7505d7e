/*
 * Serves as the base for the reset-to-default messages and adds no fields of its own. It provides
 * only a name and a Clone that copies the PD and INFO bytes into a new Reset2Default, whose FT and
 * FC stay as its constructor leaves them.
 */
using System;
using Nit.Pelsario.ByteArrayEditor;

namespace Nit.Pelsario.Comm.Command
{
    [System.Runtime.InteropServices.Guid("CEB15ECF-8E70-4d7f-8C8C-3F064F6C4DC7")]
    public class Reset2Default 
        : Message, IMessage, IParse
    {
        /// <summary>
        /// Sets nothing; the constructors of derived messages fill the frame fields.
        /// </summary>
        public Reset2Default()
        {
        }

        [System.Runtime.InteropServices.DispId(40)]
        public new String ToString()
        {
            return "Reset2Default";
        }

        [System.Runtime.InteropServices.DispId(41)]
        public new IMessage Clone()
        {
            // Called through a Reset2Default reference, this yields a plain Reset2Default, because
            // the derived messages hide Clone with new.
            Reset2Default retVal = new Reset2Default();

            byte[] newFieldPD = null;

            if (FieldPD != null)
            {
                newFieldPD = new byte[FieldPD.Length];

                for (int i = 0; i < FieldPD.Length; i++)
                {
                    newFieldPD[i] = FieldPD[i];
                }
            }

            // A null PD stays null; otherwise the copy receives a newly allocated array holding
            // the same bytes.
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
