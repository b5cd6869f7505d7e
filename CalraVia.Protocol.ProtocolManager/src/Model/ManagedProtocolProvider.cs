namespace CalraVia.Protocol.ProtocolManager.Model
{
    /// <summary>
    /// The protocol family a device speaks; the mixed-case names are the same values.
    /// </summary>
    public enum ManagedProtocolProvider
    {
        MODBUS = 0,
        BTESU = 1,
        PELSARIO = 2,
        Modbus = MODBUS,
        BtESU = BTESU,
        PelsaRio = PELSARIO
    }
}
