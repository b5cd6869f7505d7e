namespace CalraVia.Protocol.ProtocolManager.Model
{
    /// <summary>
    /// A device reached over its USB serial port.
    /// </summary>
    public class PELSARIOSingleDeviceInfo : SingleDeviceInfo
    {
        public string ObjectModelUSBSerial { get; set; }
        public string DfuVid { get; set; }
        public string DfuPid { get; set; }
        public string ManagedFirmwareVersion { get; set; }
        public string ServicePackPassword { get; set; }
        public string ConfPwd { get; set; }
    }
}
