// Common Components
using CalraVia.GUI.Template.v2;
using CalraVia.Core.Resources;
using CalraVia.GUIMasterCommon;
using CalraVia.Core.Logging;


namespace CalraVia.GUIDirector.Factories
{
    /// <summary>
    /// Factory responsible for creating SDCManager instances appropriately.
    /// </summary>
    internal class SDCFactory
    {
        /// <summary>
        /// Retrieves an SDCManager instance.        
        /// </summary>        
        internal CalraVia.GUIMasterCommon.GUIMasterModule GetModule(BTThemeParser themeParser, string brand, string applicationName, string basePath, string workingFolder, string moduleXmlPath, TxtResourceManager resourceManager, string langCode, bool textID, int logLevel, Logger logger)
        {
            return new CalraVia.SDC.SDCManager(themeParser, brand, applicationName, basePath, workingFolder, resourceManager, moduleXmlPath, langCode, textID, logLevel, logger);
        }
    }
}
