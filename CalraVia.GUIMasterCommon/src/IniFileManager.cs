/*
 * Wraps a single static AMS.Profile Ini object used to read and write named entries of a settings
 * file. CreateIni must run first, since every other method calls through _iniUser and throws
 * NullReferenceException while it is null. Each typed method binds one fixed section and entry
 * name to the generic SetValue, GetValue and HasEntry helpers, so callers can test with a
 * Does...Exist method before reading.
 */
using System;
using AMS.Profile;

namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// Manage keys contained in the settings.ini file
    /// </summary>
    public class IniFileManager
    {
        #region Constant Ini Related

        /// <summary>
        /// These strings are the actual section and entry keys in the file; changing one makes the
        /// code read and write a different key and leaves values already stored under the old name
        /// unread.
        /// </summary>
        const String localizationSection = "Localization";
        const String languageEntry = "Language";

        const String logSection = "Log";
        const String logLevelEntry = "level";

        /// <summary>
        /// The working session mode is kept in the Modbus section, not in a section of its own.
        /// </summary>
        const String modbusSection = "Modbus";
        const String workingSessionEntry = "WorkingSessionMode";
                
        #endregion

        #region Fields

        // Ini file container object
        private static Ini _iniUser;

        #endregion

        # region Public Methods

        public static void CreateIni(string path)
        {
            // Calling this again replaces the instance, so every later call uses the new file
            // path.
            _iniUser = new Ini(path);            
        }

        public static void SetLanguage(String val)
        {
            SetValue(localizationSection, languageEntry, val);
        }

        public static String GetLanguage()
        {
            return GetValue(localizationSection, languageEntry);
        }
                
        public static Boolean DoesLanguageExist()
        {
            return HasEntry(localizationSection, languageEntry);
        }

        public static void SetLogLevel(String val)
        {
            SetValue(logSection, logLevelEntry, val);
        }

        public static String GetLogLevel()
        {
            return GetValue(logSection, logLevelEntry);
        }
                
        public static Boolean DoesLogLevelExist()
        {
            return HasEntry(logSection, logLevelEntry);
        }

        public static Boolean DoesWorkingSessionModeExists()
        {
            return HasEntry(modbusSection, workingSessionEntry);
        }

        public static void SetWorkingSessionMode(string value)
        {
            SetValue(modbusSection, workingSessionEntry, value);
        }

        public static string GetWorkingSessioneMode()
        {
            return GetValue(modbusSection, workingSessionEntry);
        }

        #endregion

        #region Helper Methods

        public static void SetValue(string section, string entry, string val)
        {
            _iniUser.SetValue(section, entry, val);
        }

        public static string GetValue(string section, string entry)
        {
            // The library result is converted with ToString, so a null result would throw
            // NullReferenceException; HasEntry lets callers check first.
            return _iniUser.GetValue(section, entry).ToString();
        }
        
        public static bool HasEntry(string section, string entry)
        {
            return _iniUser.HasEntry(section, entry);
        }

        #endregion

    }
}
