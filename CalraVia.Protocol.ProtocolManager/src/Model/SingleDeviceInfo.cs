/*
 * Holds how to reach one device (addresses, passwords, service pack path), the codes that identify
 * it, and the operations queued for it. Subclasses add what their protocol family needs, and the
 * operations read these values back when they run.
 */
using System;
using System.Collections.Generic;
using CalraVia.Core.ParametersManagement;

namespace CalraVia.Protocol.ProtocolManager.Model
{
    /// <summary>
    /// One device of a MultiDeviceInfo: how to reach it and the operations to run on it.
    /// </summary>
    public abstract class SingleDeviceInfo
    {
        public Guid Guid { get; set; }
        public string MacAddress { get; set; }
        public string IpAddress { get; set; }
        public string OpenPassword { get; set; }
        public string ServicePackFullPath { get; set; }

        /// <summary>
        /// The three codes can only be set together, through SetDeviceCodes; until then they are
        /// null.
        /// </summary>
        public string DeviceCodeEthOpen { get; private set; }
        public string DeviceCodeUSB { get; private set; }
        public string DeviceID { get; private set; }

        public List<ProtocolOperationInfo> Operations { get; private set; }

        /// <summary>The device's parameters as last read.</summary>
        public ParametersTree DeviceParametersSet { get; set; }

        /// <summary>Filled by START_GET_DEVICE_INFO.</summary>
        public DeviceInformations DeviceInformations { get; internal set; }

        /// <summary>
        /// Starts every device with an empty operation list, so AddOperation and readers of
        /// Operations never meet null.
        /// </summary>
        protected SingleDeviceInfo()
        {
            Operations = new List<ProtocolOperationInfo>();
        }

        public void AddOperation(ProtocolOperationInfo operation)
        {
            Operations.Add(operation);
        }

        public void SetDeviceCodes(string deviceCodeEthOpen, string deviceCodeUSB, string deviceID)
        {
            DeviceCodeEthOpen = deviceCodeEthOpen;
            DeviceCodeUSB = deviceCodeUSB;
            DeviceID = deviceID;
        }
    }
}
