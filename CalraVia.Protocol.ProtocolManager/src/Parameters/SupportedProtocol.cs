namespace CalraVia.Protocol.ProtocolManager.Parameters
{
    /// <summary>
    /// The ways a device may be reached (appParams supportedProtocols).
    /// </summary>
    public enum SupportedProtocol
    {
        MODBUS = 0,
        PELSARIO = 1,
        PELSARIO_BTESU = 2
    }
}
