/*
 * Builds SVM modules and returns them typed as the shared GUIMasterModule base, through two
 * overloads: one takes a base path and a module XML path, the other takes plant rule XML,
 * multi-project validation XML, per-device-type rule XML and resource managers.
 */
using System.Collections;
using System.Collections.Generic;

// Resources
using CalraVia.Core.Resources;

// GUIMaster
using CalraVia.GUIMasterCommon;
using CalraVia.SVM.Model;

namespace CalraVia.GUIDirector.Factories
{
    /// <summary>
    /// Factory responsible for creating SVM instances appropriately.
    /// </summary>
    internal class SVMFactory
    {
        public CalraVia.GUIMasterCommon.GUIMasterModule GetModule(string basePath, string moduleXmlPath, TxtResourceManager resourceManager, string langCode)
        {
            // The SVM constructor receives langCode before resourceManager, the reverse of this
            // method's parameter order.
            return new CalraVia.SVM.SVM(basePath, moduleXmlPath, langCode, resourceManager);
        }

        public CalraVia.GUIMasterCommon.GUIMasterModule GetModule(string plantRulesXml, string multiProjectValidationXml, Dictionary<DeviceTypeIdentifier, string> projectRulesXml, Hashtable deviceTypeResourceManagers, string langCode, TxtResourceManager rm)
        {
            return new CalraVia.SVM.SVM(plantRulesXml, multiProjectValidationXml, projectRulesXml, deviceTypeResourceManagers, langCode, rm);
        }
    }
}
