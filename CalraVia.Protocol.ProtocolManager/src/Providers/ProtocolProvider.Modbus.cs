namespace CalraVia.Protocol.ProtocolManager.Providers
{
    /// <summary>
    /// The Modbus device on the serial line: its address, the line's speed and its device
    /// description (registers, commands, tests; see modbus/DeviceDescription.xml).
    /// </summary>
    public partial class ProtocolProvider
    {
        public int DeviceAddress { get; set; } = 1;

        public int BaudRate { get; set; } = 38400;

        public string DeviceDescriptionFile { get; set; }
    }
}
