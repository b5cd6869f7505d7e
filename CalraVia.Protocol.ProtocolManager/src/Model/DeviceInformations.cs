namespace CalraVia.Protocol.ProtocolManager.Model
{
    /// <summary>
    /// What a device tells about itself (START_GET_DEVICE_INFO).
    /// </summary>
    public class DeviceInformations
    {
        public string DeviceFriendlyName { get; set; }
        public string FirmwareVersion { get; set; }
        public string DwnRange { get; set; }
        public string UplRange { get; set; }
        public string UpdRange { get; set; }
        public int ProtocolInt { get; set; }
    }
}
