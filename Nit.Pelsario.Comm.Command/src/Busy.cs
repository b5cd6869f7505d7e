using System;
using System.Runtime.InteropServices;
using System.Web;

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// It's sent by the hardware if receved a command that have not finished to execute
    /// </summary>
    [Guid("4C192BB8-F7FF-4e4f-9BEA-1E06D3B4725A")]
    public class Busy : Message, IMessage, IParse
    {
        /// <summary>
        /// Retrieve a string that represents the current message
        /// </summary>
        [DispId(41)]
        public new string ToString()
        {
            return "Busy";
        }

        /// <summary>
        /// Creates a new message that is a copy of the current message
        /// </summary>
        [DispId(42)]
        public new IMessage Clone()
        {
            var message = new Busy();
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

    [Guid("247B7900-46D5-4f76-948E-C4B6A60220AC")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ExecuteBusy : Busy, IMessage, IParse
    {
        /// <summary>
        /// Initializes a new instance of the ExecuteBusy class
        /// </summary>
        public ExecuteBusy()
        {
            FieldFT = 0x7D;
            FieldFC = new byte[] { 0x0A };
            FieldPD = new byte[] { 0x00 };
        }


        /// <summary>
        /// Retrieve a string that represents the current message
        /// </summary>
        [DispId(45)]
        public new string ToString()
        {
            return "ExecuteBusy";
        }

        /// <summary>
        /// Creates a new message that is a copy of the current message
        /// </summary>
        [DispId(46)]
        public new IMessage Clone()
        {
            var message = new ExecuteBusy();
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
