/*
 * Serves as the base for key-parameter messages and holds three one-byte values in step with INFO.
 * Its FieldINFO setter fills them from INFO[0..2] when INFO has at least three bytes. Anyone can
 * read the values, but only code in the assembly can set them, such as that setter or the Init
 * methods of derived messages. Clone copies PD and INFO into a plain KeyPar and does not copy FT
 * or FC.
 */
using System;
using Nit.Pelsario.ByteArrayEditor;

namespace Nit.Pelsario.Comm.Command
{
    [System.Runtime.InteropServices.Guid("0BB719E8-2487-42a1-99BF-3EB07341F6D9")]
    public class KeyPar
        : Message, IMessage, IParse
    {
        public KeyPar()
        {
        }

        /// <summary>
        /// Stays zero until an INFO of three or more bytes, or a derived Init, sets it.
        /// </summary>
        byte ko_Progr;
        [System.Runtime.InteropServices.DispId(40)]
        public byte KO_Progr
        {
            get
            {
                return ko_Progr;
            }
            internal set
            {
                ko_Progr = value;
            }
        }

        byte kPar;
        [System.Runtime.InteropServices.DispId(41)]
        public byte KPar
        {
            get
            {
                return kPar;
            }
            internal set
            {
                kPar = value;
            }
        }

        byte kVal;
        [System.Runtime.InteropServices.DispId(42)]
        public byte KVal
        {
            get
            {
                return kVal;
            }
            internal set
            {
                kVal = value;
            }
        }

        [System.Runtime.InteropServices.DispId(43)]
        public new virtual byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                // The value is stored first. A null array, or one shorter than 3 bytes, keeps the
                // previous three values, and bytes beyond the third are ignored. For example, {3,
                // 7, 1} sets KO_Progr 3, KPar 7 and KVal 1.
                base.FieldINFO = value;

                if (!(value == null || value.Length < 3))
                {
                    KO_Progr = FieldINFO[0];
                    KPar = FieldINFO[1];
                    KVal = FieldINFO[2];
                }
            }
        }

        [System.Runtime.InteropServices.DispId(44)]
        public new String ToString()
        {
            return "KeyPar";
        }

        [System.Runtime.InteropServices.DispId(45)]
        public new IMessage Clone()
        {
            // Produces a plain KeyPar even when called through a KeyPar reference to a subclass,
            // since subclasses hide Clone rather than override it.
            KeyPar retVal = new KeyPar();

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

            // This goes through the setter above, so the copy's three values are parsed from the
            // copied bytes.
            retVal.FieldINFO = newFieldINFO;

            return retVal;
        }

    }
}
