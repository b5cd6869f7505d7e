using System;
using System.Web;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// Reset to default the language library
    /// Command CODE: 0x7D
    /// Command CID: 0x07
    /// </summary>
    [Guid("33E04E9F-1FF2-424f-BB1B-905377F9060D")]
    public class ResetLanguage2Default : Message, IMessage, IParse
    {
        /// <summary>
        /// Retrieve a string that represents the current message
        /// </summary>
        [DispId(40)]
        public new string ToString()
        {
            return "ResetLanguage2Default";
        }

        /// <summary>
        /// Creates a new message that is a copy of the current message
        /// </summary>
        [DispId(41)]
        public new IMessage Clone()
        {
            var message = new ResetLanguage2Default();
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

    [Guid("495BB86D-50BE-4572-9076-5E2BC8262BB7")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ExecuteResetLanguage2Default : ResetLanguage2Default, IMessage, IParse
    {
        /// <summary>
        /// Initializes a new instance of the ExecuteResetLanguage2Default class
        /// </summary>
        public ExecuteResetLanguage2Default()
        {
            FieldFT = 0x7D;
            FieldFC = new byte[] { 0x07 };
            FieldPD = new byte[] { 0x00 };
        }

        /// <summary>
        /// Retrieve a string that represents the current message
        /// </summary>
        [DispId(50)]
        public new string ToString()
        {
            return "ExecuteResetLanguage2Default";
        }

        /// <summary>
        /// Creates a new message that is a copy of the current message
        /// </summary>
        [DispId(51)]
        public new IMessage Clone()
        {
            var message = new ExecuteResetLanguage2Default();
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
