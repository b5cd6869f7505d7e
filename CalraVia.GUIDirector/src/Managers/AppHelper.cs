using CalraVia.Protocol.ProtocolManager.Model;

namespace CalraVia.GUIDirector.Managers
{
    /// <summary>
    /// State the director shares with its protocol managers.
    /// </summary>
    internal static class AppHelper
    {
        /// <summary>
        /// The devices of the current device operation (made by IProtocolManager.CreateMultiDeviceInfo).
        /// </summary>
        internal static MultiDeviceInfo Mdev { get; set; }
    }
}
