namespace CalraVia.Pelsario.ServerMD
{
    /// <summary>
    /// Context in which a Pelsario device is driven (the director's PelsarioManagerMD sets Normal on the MultiDeviceInfo).
    /// </summary>
    public enum DeviceContext
    {
        Normal = 0
    }
}
