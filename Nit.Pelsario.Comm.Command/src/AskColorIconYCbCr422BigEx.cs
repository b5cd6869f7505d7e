/*
 * Defines a message with the same FieldFT 126 and FieldFC 0x71 whose one-byte PD is 0x01 when
 * built without arguments. When built with an index, PD is 0x02 and the index is carried as two
 * INFO bytes. Clone copies PD and INFO into an instance made by the parameterless constructor.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("63ABAC89-B319-481c-AB04-36003600C8BF")]
    public class AskColorIconYCbCr422BigEx : ColorIconYCbCr422Big, IMessage, IParse
    {
        public AskColorIconYCbCr422BigEx()
        {
            FieldFT = 126;
            FieldFC = new byte[1] { 0x71 };
            FieldPD = new byte[1] { 0x01 };
        }

        public AskColorIconYCbCr422BigEx(short index)
        {
            FieldFT = 126;
            FieldFC = new byte[1] { 0x71 };
            FieldPD = new byte[1] { 0x02 };
            int len = 0x02;
            byte[] list = new byte[len];
            // The index is written big-endian, high byte first: 300 (0x012C) gives {0x01, 0x2C},
            // and -1 gives {0xFF, 0xFF}.
            list[0] = (byte)(index >> 8);
            list[1] = (byte)index;
            FieldINFO = list;
            // This is set explicitly because the inherited FieldINFO setter decodes only arrays of
            // six or more bytes, so a two-byte INFO leaves IconProgressiveIndex untouched.
            IconProgressiveIndex = index;
            
        }



        [DispId(50)]
        public new string ToString()
        {
            return "AskColorIconYCbCr422BigEx";
        }

        [DispId(51)]
        public new IMessage Clone()
        {
            AskColorIconYCbCr422BigEx result = new AskColorIconYCbCr422BigEx();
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
