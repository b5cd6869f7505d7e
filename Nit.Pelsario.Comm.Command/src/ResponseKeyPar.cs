/*
 * Builds the response that carries one key parameter as three INFO bytes, [ko_Progr, kPar, kVal].
 * The constructor sets FT, FC, a one-byte PD and a zeroed three-byte INFO. Init replaces INFO with
 * the given values, and KeyPar's INFO setter decodes them into KO_Progr, KPar and KVal. Clone uses
 * the parameterless constructor and then copies PD and INFO.
 */
using System;
using Nit.Pelsario.ByteArrayEditor;

namespace Nit.Pelsario.Comm.Command
{
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Runtime.InteropServices.Guid("D4755674-4D5D-46f6-9FEA-FBF1F62E0199")]
    public class ResponseKeyPar
        : KeyPar, IMessage, IParse
    {
        public ResponseKeyPar()
        {
            FieldFT = (byte)FTResEx.PrintFT;
            FieldFC = new byte[] { (byte)FCResEx.KEYPARFC };
            FieldPD = new byte[] { (byte)TypeParEx.MSKGETECODE };
            // These three zero bytes go through KeyPar's setter and set KO_Progr, KPar and KVal to
            // 0, so a default instance already has a full INFO.
            FieldINFO =  new byte[3];
        }

        public ResponseKeyPar(byte ko_Progr, byte kPar, byte kVal)
            : this()
        {
            Init(ko_Progr, kPar, kVal);
        }

        [System.Runtime.InteropServices.DispId(50)]
        public void Init(byte ko_Progr, byte kPar, byte kVal)
        {
            FieldFT = (byte)FTResEx.PrintFT;
            FieldFC = new byte[] { (byte)FCResEx.KEYPARFC };
            FieldPD = new byte[] { (byte)TypeParEx.MSKGETECODE };

            // For example, Init(3, 7, 1) gives INFO {3, 7, 1}. Because INFO has three bytes, the
            // setter already decodes it, and the assignments after it store the same values.
            byte[] newFieldINFO = new byte[3];

            newFieldINFO[0] = ko_Progr;
            newFieldINFO[1] = kPar;
            newFieldINFO[2] = kVal;

            FieldINFO = newFieldINFO;
            KO_Progr = ko_Progr;
            KPar = kPar;
            KVal = kVal;
        }

        [System.Runtime.InteropServices.DispId(51)]
        public new String ToString()
        {
            return "ResponseKeyPar";
        }

        [System.Runtime.InteropServices.DispId(52)]
        public new IMessage Clone()
        {
            ResponseKeyPar retVal = new ResponseKeyPar();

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

            // KeyPar's setter decodes the copy's three values here; a null or short INFO leaves
            // them at the constructor's zeros.
            retVal.FieldINFO = newFieldINFO;

            return retVal;
        }

    }
}
