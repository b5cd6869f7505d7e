using System;
using System.Collections.Generic;

namespace CalraVia.SVM.Model
{
    /// <summary>
    /// Identifies a device type, the key of the rules and of the string tables of each device type.
    /// The default instance (DeviceTypeId = int.MinValue, AdditionalInfo = empty Guid) stands for the only device of a mono-project SVM.
    /// </summary>
    public class DeviceTypeIdentifier
    {
        #region Properties

        public int DeviceTypeId { get; set; }

        public Guid AdditionalInfo { get; set; }

        #endregion

        #region Constructors

        public DeviceTypeIdentifier()
        {
            DeviceTypeId = int.MinValue;
            AdditionalInfo = Guid.Empty;
        }

        /// <summary>
        /// Device type from its id as written in the application parameters (device/@id).
        /// </summary>
        public DeviceTypeIdentifier(string deviceTypeId)
            : this()
        {
            DeviceTypeId = Int32.Parse(deviceTypeId);
        }

        #endregion

        #region EqualityComparer

        public class EqualityComparer : IEqualityComparer<DeviceTypeIdentifier>
        {
            public bool Equals(DeviceTypeIdentifier x, DeviceTypeIdentifier y)
            {
                if (ReferenceEquals(x, y))
                    return true;
                if (x == null || y == null)
                    return false;
                return x.DeviceTypeId == y.DeviceTypeId && x.AdditionalInfo == y.AdditionalInfo;
            }

            public int GetHashCode(DeviceTypeIdentifier obj)
            {
                return obj.DeviceTypeId.GetHashCode() ^ obj.AdditionalInfo.GetHashCode();
            }
        }

        #endregion
    }
}
