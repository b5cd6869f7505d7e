/*
 * Builds the GUI master module: every argument is passed, in the same order, to a new GUIMaster,
 * which is returned as a GUIMasterModule.
 */
namespace CalraVia.GUIDirector.Factories
{
    class GUIMasterFactory
    {        
        public CalraVia.GUIMasterCommon.GUIMasterModule GetModule(
            CalraVia.GUI.Template.v2.BTThemeParser themeParser,
            System.Collections.Hashtable appAttributesHT,
            bool textID,
            bool isValidatorVisible,
            CalraVia.GUIMasterCommon.MenuItems menuItems,
            CalraVia.SDC.SDCManager sdcModule,
            CalraVia.BTValidityManagerWpf.ValidityManager validityManagerModule,
            CalraVia.GUIMasterCommon.GuiMasterVisualMode visualMode,
            string imagePath,
            CalraVia.GUI.UPNPSearcher.UPNPSearcherManager uPNPSearcherManager,
            CalraVia.GUI.PlantManager.PlantManagerManager plantManagerManager,
            CalraVia.GUI.DeviceSelector.DeviceSelectorManager deviceSelectorManager)
        {
            // Arguments pass through unchecked and unchanged, and each call creates a separate
            // instance, so callers needing one shared module must keep the returned object.
            return new calravia.GUIMaster.GUIMaster(
                themeParser,
                appAttributesHT,
                textID,
                isValidatorVisible,
                menuItems,
                sdcModule,
                validityManagerModule,
                visualMode,
                imagePath,
                uPNPSearcherManager,
                plantManagerManager,
                deviceSelectorManager);
        }       
    }   
}
