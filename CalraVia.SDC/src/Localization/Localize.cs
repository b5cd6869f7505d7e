/*
 * Holds two static resource managers that other code assigns through the properties. GetString
 * resolves a key against both in one call, handing the master manager first and the SDC manager
 * second to a shared lookup helper. The fields are static, so every caller shares the same pair.
 */
using CalraVia.Core.Resources;
using CalraVia.Core.Utils;

namespace CalraVia.SDC.Localization
{
    internal class Localize
    {
        #region Fields

        private static TxtResourceManager _master;
        private static TxtResourceManager _sdcResourceManager;

        #endregion

        #region Properties

        internal static TxtResourceManager Master
        {
            get { return _master; }
            set { _master = value; }
        }

        internal static TxtResourceManager SdcResourceManager
        {
            get { return _sdcResourceManager; }
            set { _sdcResourceManager = value; }
        }

        #endregion

        #region Methods

        internal static string GetString(string key)
        {
            return BTUtil.GetStringFromMultipleDictionary(key, _master, _sdcResourceManager);
        }

        #endregion
    }
}
