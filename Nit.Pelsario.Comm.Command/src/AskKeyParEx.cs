/*
 * Builds the request for one key parameter, which two bytes identify. The constructors and Init
 * set the frame type, the function code and a one-byte PD. Init then writes the two identifying
 * bytes into INFO and mirrors them into KO_Progr and KPar. Clone copies PD and INFO into a new
 * instance made by the parameterless constructor.
 */
using System;
using Nit.Pelsario.ByteArrayEditor;

namespace Nit.Pelsario.Comm.Command
{
    [System.Runtime.InteropServices.Guid("A881E008-A23A-4b3d-A6A1-2671FE2F2480")]
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    public class AskKeyParEx
        : KeyPar, IMessage, IParse
    {
        public AskKeyParEx()
        {
            FieldFT = (byte)FTCMDEx.PrintFT;
            FieldFC = new byte[] { (byte)FCCMDEx.KEYPARFC };
            FieldPD = new byte[] { (byte)TypeParEx.MSGASKECODE };
        }

        /// <summary>
        /// this() runs first, so Init rewrites the frame fields with the same values before adding
        /// INFO.
        /// </summary>
        public AskKeyParEx(byte ko_Progr, byte kPar) : this()
        {
            Init(ko_Progr, kPar);
        }

        [System.Runtime.InteropServices.DispId(52)]
        public void Init(byte ko_Progr, byte kPar)
        {
            FieldFT = (byte)FTCMDEx.PrintFT;
            FieldFC = new byte[] { (byte)FCCMDEx.KEYPARFC };
            FieldPD = new byte[] { (byte)TypeParEx.MSGASKECODE };

            // INFO is [ko_Progr, kPar]; for example, Init(3, 7) gives {3, 7}.
            byte[] newFieldINFO = new byte[2];

            newFieldINFO[0] = ko_Progr;
            newFieldINFO[1] = kPar;

            FieldINFO = newFieldINFO;
            // KeyPar's INFO setter parses only arrays of three or more bytes, so after this
            // two-byte INFO the properties must be set here by hand. KVal is left unchanged.
            KO_Progr = ko_Progr;
            KPar = kPar;
        }

        [System.Runtime.InteropServices.DispId(50)]
        public new String ToString()
        {
            return "AskKeyParEx";
        }

        [System.Runtime.InteropServices.DispId(51)]
        public new IMessage Clone()
        {
            AskKeyParEx retVal = new AskKeyParEx();

            byte[] newFieldPD = null;

            if (FieldPD != null)
            {
                newFieldPD = new byte[FieldPD.Length];

                for (int i = 0; i < FieldPD.Length; i++)
                {
                    newFieldPD[i] = FieldPD[i];
                }
            }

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

            // KeyPar's setter needs three bytes, so a two-byte INFO leaves the copy's KO_Progr and
            // KPar at zero.
            retVal.FieldINFO = newFieldINFO;

            return retVal;
        }

    }
}
