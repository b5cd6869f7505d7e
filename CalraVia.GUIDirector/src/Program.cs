/*
 * Starts the application by reading command-line switches into GlobalProperties, extracting the
 * parameter XML, and preparing folders and the ini file from it. It then hands control to the
 * GUIDirector manager through Init and Run. The order is fixed: CreateIni reads properties through
 * GenericUtilities.PropertyParser, which needs the XML that InitAppAttributes has just copied to
 * the temp folder.
 */
using System;
using System.IO;
using CalraVia.Core.Utils;
using CalraVia.GUIDirector.Managers;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIMasterCommon;

namespace CalraVia.GUIDirector
{
    internal static class Program
    {
        /// <summary>
        /// Starts the program. Switches: /debug, /expert:&lt;working session&gt;, /check:&lt;CheckModes value&gt;.
        /// </summary>
        [STAThread]
        internal static void Main(string[] args)
        {
            foreach (string arg in args)
            {
                // Leading slashes or dashes are dropped and the rest is split once at the first
                // ':' or '=', so "/expert:3" and "-expert=3" both give {"expert", "3"}; unmatched
                // switch names are ignored.
                string[] parts = arg.TrimStart('/', '-').Split(new[] { ':', '=' }, 2);
                switch (parts[0].ToLower())
                {
                    case "debug":
                        GlobalProperties.SetDebugMode();
                        break;
                    case "expert":
                        // Both expert and check need a numeric value after the separator; a
                        // missing or non-integer value throws here and startup stops.
                        GlobalProperties.SetExpert(int.Parse(parts[1]));
                        break;
                    case "check":
                        GlobalProperties.SetCheckMode((CheckModes)int.Parse(parts[1]));
                        break;
                }
            }

            GenericUtilities.InitAppAttributes();
            CreateIni();

            Managers.GUIDirector director = new Managers.GUIDirector();
            director.Init();
            director.Run();
        }

        /// <summary>
        /// The ini file exists before the appParams are parsed: the Modbus device attributes read their working session from it.
        /// The shipped Modbus device description goes where the firmware update reads it (protocol/confFilePath of the
        /// common application data folder).
        /// </summary>
        internal static void CreateIni()
        {
            AppAttributes.SoftwareFriendlyName = GenericUtilities.PropertyParser.GetProperty("appParams/application/softwareFriendlyName");
            AppAttributes.SetApplicationVersion(
                GenericUtilities.PropertyParser.GetProperty("appParams/application/version/v"),
                GenericUtilities.PropertyParser.GetProperty("appParams/application/version/r"),
                GenericUtilities.PropertyParser.GetProperty("appParams/application/version/b"));
            AppFolderManager.Brand = GenericUtilities.PropertyParser.GetProperty("appParams/application/brand");
            // AppFolderManager builds its folders from the brand and the name-with-version, so
            // both are set before the AppData folder is asked for and created.
            AppFolderManager.SwFriendlyNameWithVersion = AppAttributes.SoftwareNameWithVersion;
            BTUtil.CreateFolder(AppFolderManager.GetFolder(FolderTypes.AppData));
            IniFileManager.CreateIni(Path.Combine(AppFolderManager.GetFolder(FolderTypes.AppData), "app.ini"));

            string confFilePath = GenericUtilities.PropertyParser.GetProperty("appParams/protocol/confFilePath", string.Empty);
            string description = Path.Combine(Path.GetDirectoryName(typeof(Program).Assembly.Location), confFilePath, "DeviceDescription.xml");
            // When the description is not shipped, nothing is copied and no error is raised;
            // otherwise it overwrites any copy from an earlier run.
            if (File.Exists(description))
            {
                BTUtil.CreateFolder(Path.Combine(AppFolderManager.AppDataFolder, confFilePath));
                File.Copy(description, Path.Combine(AppFolderManager.AppDataFolder, confFilePath, "DeviceDescription.xml"), true);
            }
        }
    }
}
