using System;
using System.Collections.Generic;

// Resources
using CalraVia.Core.Resources;
// Common Components
using CalraVia.GUI.Template.v2;

// GUIMaster
using CalraVia.GUIMasterCommon;


namespace CalraVia.GUIDirector.Factories
{
    /// <summary>
    /// Factory responsible for creating ValidityManager instances appropriately.
    /// </summary>
    internal class ValidityManagerFactory
    {
        /// <summary>
        /// Retrieves a ValidityManager instance.        
        /// </summary>        
        public CalraVia.GUIMasterCommon.GUIMasterModule GetModule(TxtResourceManager master, string language, string logPath, int logLevel, BTThemeParser themeParser, Dictionary<int, String> dictOwnerIdDescriptionKey)
        {
            
            return CalraVia.BTValidityManagerWpf.ValidityManager.GetInstance(master, language, logPath, logLevel, themeParser, dictOwnerIdDescriptionKey);
        }
    }
}
