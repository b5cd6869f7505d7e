using System;
using System.Web;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    [Guid("224989B5-1B92-4a7a-9523-FF445FAB1BEB")]
    public class Reboot : Message, IMessage, IParse
    {
        /// <summary>
        /// Retrieve a string that represents the current message
        /// </summary>
        [DispId(40)]
        public new string ToString()
        {
            return "Reboot";
        }

        /// <summary>
        /// Creates a new message that is a copy of the current message
        /// </summary>
        [DispId(41)]
        public new IMessage Clone()
        {
            var message = new Reboot();
            byte[] packetData = null;
            if (FieldPD != null)
            {
                packetData = new byte[FieldPD.Length];
                for (var i = 0; i < FieldPD.Length; i++)
                {
                    packetData[i] = FieldPD[i];
                }
            }
            message.FieldPD = packetData;

            byte[] fieldINFO = null;
            if (FieldINFO != null)
            {
                fieldINFO = new byte[FieldINFO.Length];
                for (var i = 0; i < FieldINFO.Length; i++)
                {
                    fieldINFO[i] = FieldINFO[i];
                }
            }
            message.FieldINFO = fieldINFO;
            return message;
        }
    }

    [Guid("664ACE77-351F-4908-ADDF-5050A0EC7D3D")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ExecuteReboot : Reboot, IMessage, IParse
    {
        /// <summary>
        /// Initializes a new instance of the ExecuteReboot
        /// </summary>
        public ExecuteReboot()
        {
            FieldFT = 0x7D;
            FieldFC = new byte[] { 0x0B };
            FieldPD = new byte[] { 0x00 };
        }

        /// <summary>
        /// Retrieve a string that represents the current message
        /// </summary>
        [DispId(50)]
        public new string ToString()
        {
            return "ExecuteReboot";
        }

        /// <summary>
        /// Creates a new message that is a copy of the current message
        /// </summary>
        [DispId(51)]
        public new IMessage Clone()
        {
            var message = new ExecuteReboot();
            byte[] packetData = null;
            if (FieldPD != null)
            {
                packetData = new byte[FieldPD.Length];
                for (var i = 0; i < FieldPD.Length; i++)
                {
                    packetData[i] = FieldPD[i];
                }
            }
            message.FieldPD = packetData;

            byte[] fieldINFO = null;
            if (FieldINFO != null)
            {
                fieldINFO = new byte[FieldINFO.Length];
                for (var i = 0; i < FieldINFO.Length; i++)
                {
                    fieldINFO[i] = FieldINFO[i];
                }
            }
            message.FieldINFO = fieldINFO;
            return message;
        }
    }
}
