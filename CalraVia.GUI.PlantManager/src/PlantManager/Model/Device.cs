using System;
using calravia.GUIMaster.Common;

namespace CalraVia.GUI.PlantManager.Model
{
    /// <summary>
    /// A device of the plant (found by the searcher, taken from the selector, or read from the plant).
    /// </summary>
    public class Device : DeviceInfo
    {
        /// <summary>
        /// Identifier of the device in the plant.
        /// </summary>
        public Guid Guid { get; set; }

        /// <summary>
        /// Device id of appParams (devices/device/@id).
        /// </summary>
        public string Id { get; set; }

        public string PasswordOpen { get; set; }

        public string ServicePack { get; set; }

        public string PEEnabled { get; set; }

        public string PEBaseAddress { get; set; }

        public string PELowAddress { get; set; }

        public string PEHighAddress { get; set; }

        public string PIEnabled { get; set; }

        public string PIBaseAddress { get; set; }

        public string PILowAddress { get; set; }

        public string PIHighAddress { get; set; }
    }
}
