/*
 * Keeps two resource managers in static fields shared by the whole assembly and looks up localized
 * text by key across both through BTUtil, passing the master first. The formatting overloads use
 * the looked-up text as a string.Format pattern: placeholders {0} to {2} take the arguments, and a
 * stray brace in the text throws FormatException.
 */
using CalraVia.Core.Resources;
using CalraVia.Core.Utils;

namespace CalraVia.GalviVex.Localization
{
    internal class Localize
    {
        #region Fields

        private static TxtResourceManager _master;
        private static TxtResourceManager _galviVexResourceManager;

        #endregion

        #region Properties

        internal static TxtResourceManager Master
        {
            get { return _master; }
            set { _master = value; }
        }

        internal static TxtResourceManager GalviVexResourceManager
        {
            get { return _galviVexResourceManager; }
            set { _galviVexResourceManager = value; }
        }

        #endregion

        #region Methods

        internal static string GetString(string key)
        {
            return BTUtil.GetStringFromMultipleDictionary(key, _master, _galviVexResourceManager);
        }

        internal static string GetString(string key, string arg0)
        {
            return string.Format(GetString(key), arg0);
        }

        internal static string GetString(string key, string arg0, string arg1)
        {
            return string.Format(GetString(key), arg0, arg1);
        }

        internal static string GetString(string key, string arg0, string arg1, string arg2)
        {
            return string.Format(GetString(key), arg0, arg1, arg2);
        }

        #endregion
    }
}
