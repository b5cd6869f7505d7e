/*
 * Groups the devices an operation batch targets with the protocol family, allowed protocols, debug
 * flag and device context that apply to all of them; devices are appended with AddDevice and
 * dropped together with ClearDevices.
 */
using System.Collections.Generic;
using CalraVia.Pelsario.ServerMD;
using CalraVia.Protocol.ProtocolManager.Parameters;

namespace CalraVia.Protocol.ProtocolManager.Model
{
    /// <summary>
    /// The devices an operation runs on, all of one protocol family.
    /// </summary>
    public class MultiDeviceInfo
    {
        private readonly List<SingleDeviceInfo> _deviceInfos = new List<SingleDeviceInfo>();

        public ManagedProtocolProvider ManagedProtocolProvider { get; set; }

        public SupportedProtocol DefaultAllowedProtocols { get; set; }

        public bool DebugMode { get; set; }

        public DeviceContext DeviceContext { get; set; }

        /// <summary>
        /// Hands out the live list itself, so changes made through it and through AddDevice or
        /// ClearDevices act on the same list.
        /// </summary>
        public List<SingleDeviceInfo> DeviceInfos
        {
            get { return _deviceInfos; }
        }

        public void AddDevice(SingleDeviceInfo singleDeviceInfo)
        {
            _deviceInfos.Add(singleDeviceInfo);
        }

        public void ClearDevices()
        {
            _deviceInfos.Clear();
        }
    }
}
