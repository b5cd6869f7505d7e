/*
 * Modbus connection settings; ModbusManager parses DeviceAddress and Bauderate with int.Parse and
 * builds a path from ConfFilePath.
 */
namespace CalraVia.GUIDirector.Protocol.ProtocolInfos
{
    internal class ModbusProtocolInfos : ProtocolInfos
    {
        internal int WorkingSession;
        internal string WorkingSessionPassword;
        internal string DeviceAddress;
        internal string ProtocolType;
        internal string Bauderate;
        internal string ConfFilePath;
    }
}
