using System;

namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// Define All type of folders that can be used by the applications. This is flag type enum
    /// so it can be ORed
    /// </summary>
    [Flags]
    public enum FolderTypes
    {
        TemporaryFolder = 0x1,
        ServicePackFolder = 0x2,
        LogFolder = 0x4, // Log Folder will be shared to reflect global application log
        IniFolder = 0x8, // from now the Ini folder become global for the entire application
        LpzContent = 0x10,
        ProtocolTmp = 0x20,
        AppData = 0x40, // The application data folder itself
        CfgRestore = 0x80,
        GuiTemplateWorkingFolder = 0x100,
        GuiTemplateWorkingFolderLocalizer = 0x200,
        StaticResources = 0x400,
        SkinsRepository = 0x800,
        SkinContentFolder = 0x1000,
        ModbasXmlFilePath = 0x4000,
        ExchangeFolder = 0x8000,
        PlantDataFolder = 0x10000,
        PluginsDataRepository = 0x0800000, // It is a static list of plugins with its data

        // Names used by the director, the protocol helpers and the SDC
        tmp = TemporaryFolder,
        Tmp = TemporaryFolder,
        Logs = LogFolder,
        IniTes = IniFolder,
        LocalizedStringsT1 = GuiTemplateWorkingFolderLocalizer,
        ThemePath = SkinsRepository,
        SkinRepo = SkinsRepository,
        UserThemes = SkinContentFolder
    }
}
