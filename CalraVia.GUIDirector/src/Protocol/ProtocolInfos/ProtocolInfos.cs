/*
 * Holds the base data shared by protocol-specific infos: friendly name and firmware version.
 */
namespace CalraVia.GUIDirector.Protocol.ProtocolInfos
{
    internal abstract class ProtocolInfos
    {
        internal string DeviceFriendlyName;
        internal string ManagedFirmwareVersion;
    }
}
