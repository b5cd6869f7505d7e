/*
 * Defines a fixed message. The constructor sets FieldFT to 126, FieldFC to 0x71 and FieldPD to the
 * single byte 0x00, with no INFO. Clone rebuilds an equal message, so any INFO decoding comes from
 * the inherited ColorIconYCbCr422Big setter.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    [Guid("8DC31E7E-EF32-4299-B8B0-308FA53CF3C3")]
    public class AskColorIconYCbCr422Big : ColorIconYCbCr422Big, IMessage, IParse
    {
        public AskColorIconYCbCr422Big()
        {
            FieldFT = 126;
            FieldFC = new byte[1] { 0x71 };
            FieldPD = new byte[1] { 0x00 };
        }
        [DispId(50)]
        public new string ToString()
        {
            return "AskColorIconYCbCr422Big";
        }

        [DispId(51)]
        public new IMessage Clone()
        {
            // The fresh instance brings FT, FC and the default PD. Only PD and INFO are then
            // replaced with element-by-element copies, so the clone shares no array with this
            // message.
            AskColorIconYCbCr422Big result = new AskColorIconYCbCr422Big();
            byte[] pd = null;
            if (FieldPD != null)
            {
                pd = new byte[FieldPD.Length];
                for (int cnt = 0; cnt < FieldPD.Length; cnt++)
                {
                    pd[cnt] = FieldPD[cnt];
                }
            }
            result.FieldPD = pd;
            byte[] info = null;
            if (FieldINFO != null)
            {
                info = new byte[FieldINFO.Length];
                for (int cnt = 0; cnt < FieldINFO.Length; cnt++)
                {
                    info[cnt] = FieldINFO[cnt];
                }
            }
            result.FieldINFO = info;
            return result;
        }
    }
}
