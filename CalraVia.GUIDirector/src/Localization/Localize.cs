/*
 * Holds the resource table of the director's strings and looks keys up in it. Until a table is
 * set, GetString returns the key itself. The overloads pass the looked-up text to string.Format
 * with their arguments.
 */
using CalraVia.Core.Resources;

namespace CalraVia.GUIDirector.Localization
{
    /// <summary>
    /// Strings of the director: the table GUIDirector.strings.&lt;lang&gt; (Resources) in the application's language.
    /// </summary>
    internal class Localize
    {
        #region Fields

        private static TxtResourceManager _applicationResourceManager;

        #endregion

        #region Properties

        internal static TxtResourceManager ApplicationResourceManager
        {
            get { return _applicationResourceManager; }
            set { _applicationResourceManager = value; }
        }

        #endregion

        #region Methods

        internal static string GetString(string key)
        {
            // With no table loaded, the key is the result, so the key still shows on screen.
            if (_applicationResourceManager == null)
                return key;

            return _applicationResourceManager.GetString(key);
        }

        /// <summary>
        /// When no table is loaded, the key itself is the format string, so a key without
        /// placeholders comes back unchanged.
        /// </summary>
        internal static string GetString(string key, string arg0)
        {
            return string.Format(GetString(key), arg0);
        }

        internal static string GetString(string key, string arg0, string arg1)
        {
            return string.Format(GetString(key), arg0, arg1);
        }

        #endregion
    }
}
