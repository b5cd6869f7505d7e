namespace CalraVia.Protocol.ProtocolManager.Model
{
    /// <summary>
    /// A device reached over Modbus (RS485), with its working session.
    /// </summary>
    public class MODBUSSingleDeviceInfo : SingleDeviceInfo
    {
        public int WorkingSessionType { get; set; }
        public string WorkingSessionPassword { get; set; }
    }
}
