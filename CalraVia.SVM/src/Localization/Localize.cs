using System.Collections;
using CalraVia.Core.Resources;
using CalraVia.Core.Utils;
using CalraVia.SVM.Model;

namespace CalraVia.SVM.Localization
{
    /// <summary>
    /// Strings of the validator: those of the device type being validated (or of the master) first, then SVM's own.
    /// </summary>
    internal class Localize
    {
        #region Fields

        private static TxtResourceManager _master;
        private static TxtResourceManager _svmResourceManager;
        private static Hashtable _deviceTypeResourceManagers;
        private static TxtResourceManager _currentDeviceRM;

        #endregion

        #region Properties

        internal static TxtResourceManager Master
        {
            get { return _master; }
            set { _master = value; }
        }

        internal static TxtResourceManager SvmResourceManager
        {
            get { return _svmResourceManager; }
            set { _svmResourceManager = value; }
        }

        /// <summary>
        /// String tables of the device types (DeviceTypeIdentifier → TxtResourceManager).
        /// </summary>
        internal static Hashtable DeviceTypeResourceManagers
        {
            get { return _deviceTypeResourceManagers; }
            set { _deviceTypeResourceManagers = value; }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Uses the string table of the given device type, if any, in place of the master.
        /// </summary>
        internal static void SetCurrentDeviceRM(DeviceTypeIdentifier deviceType)
        {
            _currentDeviceRM = null;
            if (_deviceTypeResourceManagers == null || deviceType == null)
                return;

            DeviceTypeIdentifier.EqualityComparer comparer = new DeviceTypeIdentifier.EqualityComparer();
            foreach (DictionaryEntry entry in _deviceTypeResourceManagers)
            {
                if (comparer.Equals(entry.Key as DeviceTypeIdentifier, deviceType))
                {
                    _currentDeviceRM = entry.Value as TxtResourceManager;
                    return;
                }
            }
        }

        internal static void ResetCurrentDeviceRM()
        {
            _currentDeviceRM = null;
        }

        internal static string GetString(string key)
        {
            return BTUtil.GetStringFromMultipleDictionary(key, _currentDeviceRM ?? _master, _svmResourceManager);
        }

        internal static string GetString(string key, string arg0)
        {
            return string.Format(GetString(key), arg0);
        }

        #endregion
    }
}
