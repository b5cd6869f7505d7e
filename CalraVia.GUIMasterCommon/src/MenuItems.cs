/*
 * Flag values for the main menu sections, each a distinct bit so that several sections can be
 * combined with bitwise OR; the second group gives alternative names sharing those same values.
 */
using System;

namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// Enum che rappresenta il menu principale dell'applicativo
    /// </summary>
    [Flags]
    public enum MenuItems
    {
        ProjectOperations             = 0x1,
        DeviceOperations              = 0x2,
        PrintToFileOperation          = 0x4,
        BabelFishImportOperation      = 0x8,
        ModBusOperations              = 0x10,
        Languages = 0x20,
        Info = 0x40,
        CsvExport = 0x80,
        MatricialDigitalOperations    = 0x100,
        /// <summary>
        /// The highest bit is 0x200, so a mask holding all ten sections is 0x3FF.
        /// </summary>
        PlantManagerAndSearcher       = 0x200,

        // Names used by the director (appParams menus and bars)
        None                          = 0x0,
        /// <summary>
        /// Because aliases share values, Enum.ToString may return either name for the same bit.
        /// </summary>
        FileMenu                      = ProjectOperations,
        ToolsMenu                     = DeviceOperations,
        PrintToFile                   = PrintToFileOperation,
        Import                        = BabelFishImportOperation,
        ModbusBar                     = ModBusOperations,
        LanguageBar                   = Languages,
        InfoPanel                     = Info,
        MatricialBar                  = MatricialDigitalOperations,
        PPManagerBar                  = PlantManagerAndSearcher
    }
}
