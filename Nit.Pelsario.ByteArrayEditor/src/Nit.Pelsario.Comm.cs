using System;

namespace Nit.Pelsario.Comm
{
    /// <summary>
    /// Frame types (FT).
    /// </summary>
    public static class MessageType
    {
        public const byte Execute = 0x7D;
        public const byte AskInformation = 0x7E;
        public const byte Response = 0x7F;
        /// <summary>PD[0] of a soft message: a data page with a 16-bit INFO length.</summary>
        public const byte SoftMessage = 0x05;
    }

    /// <summary>
    /// Function codes (FC) shared by several frames.
    /// </summary>
    public static class ParsingFactory
    {
        public const byte ACK_CKS = 0x01;
        public const byte OTHERS_INFO = 0x80;
        public const byte KOUTPUT = 0x8D;
    }
}
