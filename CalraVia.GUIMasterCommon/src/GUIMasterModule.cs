using CalraVia.Core.Resources;

namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// This class represents a GUIMaster extenstion module.
    /// </summary>
    public abstract class GUIMasterModule
    {        
        #region Callbacks

        /// <summary>
        /// Notify to the module that the language in use have been changed.
        /// </summary>
        /// <param name="languageCode">The code of the new language.</param>
        /// <param name="newMasterRes">The resources object for the new language.</param>
        public abstract void ChangeLanguage(string languageCode, TxtResourceManager newMasterRes);

        #region Events

        /// <summary>
        /// Event triggered when an error is catched
        /// </summary>
        public abstract event ErrorCollectedEventHandler ErrorCollected;

        #endregion

        #endregion
    }
}
