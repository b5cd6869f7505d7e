namespace CalraVia.Protocol.ProtocolManager.Model
{
    /// <summary>
    /// The operations a protocol manager runs on a device.
    /// </summary>
    public enum OperationType
    {
        START_UPLOAD,
        START_DOWNLOAD,
        START_FW_UPDATE,
        START_GET_FW_WORKING_MOD,
        START_GET_DEVICE_INFO
    }
}
