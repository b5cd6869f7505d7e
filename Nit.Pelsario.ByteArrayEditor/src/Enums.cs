using System;

namespace Nit.Pelsario.ByteArrayEditor
{
    /// <summary>
    /// Frame type (FT) of a message.
    /// </summary>
    public enum Function : byte
    {
        Execute = 0x7D,
        Ask = 0x7E,
        Response = 0x7F
    }

    /// <summary>
    /// FT of the commands sent to the device.
    /// </summary>
    public enum FTCMDEx : byte
    {
        ExecuteFT = 0x7D,
        PrintFT = 0x7E
    }

    /// <summary>
    /// FT of the messages that carry data (Execute, Response).
    /// </summary>
    public enum FTResEx : byte
    {
        ExecuteFT = 0x7D,
        PrintFT = 0x7F
    }

    /// <summary>
    /// FC of the commands sent to the device.
    /// </summary>
    public enum FCCMDEx : byte
    {
        RESET2DEFAULTFC = 0x06,
        TEXTUALMESSAGEFC = 0x72,
        KEYPARFC = 0x8D
    }

    /// <summary>
    /// FC of the messages that carry data.
    /// </summary>
    public enum FCResEx : byte
    {
        TEXTUALMESSAGEFC = 0x72,
        KEYPARFC = 0x8D
    }

    /// <summary>
    /// PD[0]: up to 4 it counts the INFO bytes; 5 is a data page, followed by a 16-bit INFO length.
    /// </summary>
    public enum TypeParEx : byte
    {
        MSGEMPTY = 0x00,
        ESCODEREQ = 0x01,
        MSGASKECODE = 0x02,
        MSGASKTEXT = 0x02,
        MSKGETECODE = 0x03,
        MSGRESPTEXT = 0x05,
        MSGRESPTEXTEX = 0x05
    }
}
