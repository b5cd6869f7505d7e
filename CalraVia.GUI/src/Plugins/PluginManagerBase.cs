using System.Collections;
using CalraVia.GUI.Template.v2;

namespace CalraVia.GUI.Plugins.Common
{
    /// <summary>
    /// Base of the editor plugins: a dialog that edits a value, given and read back as a list of
    /// values or as XML text.
    /// </summary>
    public abstract class PluginManagerBase
    {
        #region Properties

        /// <summary>
        /// Theme of the plugins' dialogs
        /// </summary>
        public static BTThemeParser ThemeParser { get; set; }

        #endregion

        #region Public Methods

        public abstract void Show();

        public abstract Response GetResponse();

        public abstract string GetDescription();

        public abstract ArrayList GetValues();

        public abstract void SetValues(ArrayList values);

        public abstract string GetXmlData();

        public abstract void SetXmlData(string xmlData);

        #endregion
    }
}
