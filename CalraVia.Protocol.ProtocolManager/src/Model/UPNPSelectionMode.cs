namespace CalraVia.Protocol.ProtocolManager.Model
{
    /// <summary>
    /// Whether the progress dialog lets the user pick devices found on the network.
    /// </summary>
    public enum UPNPSelectionMode
    {
        NOT_VISIBLE,
        VISIBLE
    }
}
