/*
 * Holds PELSARIO-specific device data on top of the common fields: allowed protocols, USB codes
 * and IDs, a device ID and several passwords.
 */
using CalraVia.Protocol.ProtocolManager.Parameters;

namespace CalraVia.GUIDirector.Protocol.ProtocolInfos
{
    internal class PELSARIOProtocolInfos : ProtocolInfos
    {
        internal SupportedProtocol SupportedProtocols;
        internal string DeviceCodeUSB;
        internal string DeviceID;
        internal string[] UsbVIdsPids;
        internal string ConfPwd;
        internal string DefaultPwd;
        internal string ExtraPwd;
        internal string ServicePackPassword;
    }
}
