/*
 * Looks up localized strings for the tree through two static text resource managers. Both start
 * null, are set only through their properties and are shared by every caller in the process.
 */
using CalraVia.Core.Resources;
using CalraVia.Core.Utils;

namespace CalraVia.BTTree.Localization
{
    internal class Localize
    {
        #region Fields

        private static TxtResourceManager _master;
        private static TxtResourceManager _bttreeResourceManager;

        #endregion

        #region Properties

        internal static TxtResourceManager Master
        {
            get { return _master; }
            set { _master = value; }
        }

        internal static TxtResourceManager BttreeResourceManager
        {
            get { return _bttreeResourceManager; }
            set { _bttreeResourceManager = value; }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Passes the master manager first and the tree's own manager second; which one supplies a
        /// key is decided inside BTUtil.
        /// </summary>
        internal static string GetString(string key)
        {
            return BTUtil.GetStringFromMultipleDictionary(key, _master, _bttreeResourceManager);
        }

        #endregion
    }
}
