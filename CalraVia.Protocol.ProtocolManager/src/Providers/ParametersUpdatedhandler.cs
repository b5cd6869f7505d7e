using CalraVia.Core.ParametersManagement;

namespace CalraVia.Protocol.ProtocolManager.Providers
{
    /// <summary>
    /// Raised when a protocol provider has read new parameter values from a device.
    /// </summary>
    public delegate void ParametersUpdatedhandler(ParametersTree pars);
}
