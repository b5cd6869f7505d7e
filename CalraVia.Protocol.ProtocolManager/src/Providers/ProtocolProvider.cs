namespace CalraVia.Protocol.ProtocolManager.Providers
{
    /// <summary>
    /// The serial line the protocol manager talks over: the number n of port "COM&lt;n&gt;".
    /// </summary>
    public partial class ProtocolProvider
    {
        public int ComPortNum { get; set; }
    }
}
