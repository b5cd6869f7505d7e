/*
 * Exercises the static start-up services the director relies on: AppFolderManager's folders,
 * IniFileManager's app.ini, LogManager's log file and LanguageManager's string tables. The
 * folder-based tests first set the brand and the versioned name, then call InitAppFolders. They
 * delete the folders they created in a finally block, so each run starts from nothing. The
 * string-table test needs no folders and loads tables by the resource and table names it passes.
 */
using System;
using System.IO;

using CalraVia.Core.Resources;
using CalraVia.Core.Utils;
using CalraVia.GUIMasterCommon;
using Xunit;

namespace CalraVia.GUIMasterCommon.Tests
{
    /// <summary>
    /// The common base as the director uses it at start-up: application folders, app.ini, log, string tables
    /// </summary>
    public class CommonBaseTests
    {
        /// <summary>
        /// Used as the brand, so the folders created and deleted here carry a name only these tests
        /// use.
        /// </summary>
        private const string Brand = "CalraViaTestBrand";

        private static void InitFolders()
        {
            AppFolderManager.Brand = Brand;
            AppFolderManager.SwFriendlyNameWithVersion = "Configurator 1.0.0";
            AppFolderManager.InitAppFolders();
        }

        [Fact]
        public void FoldersAndIniFileAsTheDirectorReadsThem()
        {
            InitFolders();
            try
            {
                // folders asked for under the names the director, GUIMaster and SDC use are registered and created
                Assert.Equal(AppFolderManager.AppDataFolder, AppFolderManager.GetFolder(FolderTypes.AppData));
                Assert.True(Directory.Exists(AppFolderManager.GetFolder(FolderTypes.Tmp)));
                Assert.True(Directory.Exists(AppFolderManager.GetFolder(FolderTypes.SkinRepo)));
                Assert.StartsWith(AppFolderManager.GetFolder(FolderTypes.TemporaryFolder), AppFolderManager.CreateMyTempFolderName());

                // first start (the director's ReadIniFile): no entries yet, defaults written, then the language changed
                string iniPath = Path.Combine(AppFolderManager.GetFolder(FolderTypes.AppData), "app.ini");
                // Deleting the file first makes this a first start even when an earlier run left
                // one behind.
                File.Delete(iniPath);
                IniFileManager.CreateIni(iniPath);
                Assert.False(IniFileManager.HasEntry("Localization", "Language"));
                IniFileManager.SetValue("Localization", "Language", "en");
                IniFileManager.SetValue("Log", "level", "0");
                IniFileManager.SetWorkingSessionMode("1");
                // SetLanguage overwrites the "en" written above, so the file read back holds "it".
                IniFileManager.SetLanguage("it");

                // next start reads the file back
                IniFileManager.CreateIni(iniPath);
                Assert.True(IniFileManager.DoesLanguageExist());
                Assert.Equal("it", IniFileManager.GetLanguage());
                Assert.Equal("0", IniFileManager.GetLogLevel());
                Assert.Equal("1", IniFileManager.GetWorkingSessioneMode());
                // Sections appear in the order first written, with one key each, and the language
                // key keeps its place while its value changes.
                Assert.Equal(new[] { "[Localization]", "Language=it", "[Log]", "level=0", "[Modbus]", "WorkingSessionMode=1" },
                    File.ReadAllLines(iniPath));

                // temporary folders go at the end
                AppFolderManager.UninitAppFolders();
                // UninitAppFolders removes the temporary folder, while app.ini in AppData stays.
                Assert.False(Directory.Exists(AppFolderManager.GetFolder(FolderTypes.TemporaryFolder)));
                Assert.True(File.Exists(iniPath));
            }
            finally
            {
                // Deletes the folder above AppDataFolder, so everything created under it goes too.
                BTUtil.SafeDeleteDirectory(Path.GetDirectoryName(AppFolderManager.AppDataFolder));
            }
        }

        [Fact]
        public void LogIsWrittenOnlyOnceActivated()
        {
            InitFolders();
            string logFolder = AppFolderManager.GetFolder(FolderTypes.Logs);
            string logFile = Path.Combine(logFolder, "TestApp.log");
            try
            {
                File.Delete(logFile);

                // the director's InitApplication then ActivateLogs(level from the ini)
                LogManager.CreateLogFile();
                // Logged before the file parameters are set, this line must not appear in the
                // file.
                LogManager.Log("not written");
                LogManager.SetLogLevel(1);
                LogManager.SetLogFileParams("TestApp", logFolder);
                // The format arguments are filled in, so the file's first line ends with "device A
                // on COM7".
                LogManager.Log("device {0} on {1}", "A", "COM7");
                LogManager.LogException(new InvalidOperationException("boom"), "[Test]");

                string[] lines = File.ReadAllLines(logFile);
                Assert.Equal(1, LogManager.GetLogLevel());
                Assert.DoesNotContain(lines, l => l.Contains("not written"));
                Assert.EndsWith("device A on COM7", lines[0]);
                // The exception is written on the second line as the given prefix followed by its
                // type and message.
                Assert.Contains("[Test] System.InvalidOperationException: boom", lines[1]);
            }
            finally
            {
                BTUtil.SafeDeleteDirectory(Path.GetDirectoryName(AppFolderManager.MyDocumentsFolder));
                BTUtil.SafeDeleteDirectory(Path.GetDirectoryName(AppFolderManager.AppDataFolder));
            }
        }

        [Fact]
        public void StringTableOfTheLanguageWithEnglishFallback()
        {
            TxtResourceManager it = LanguageManager.InitLanguage("Test.Resources", "Test.strings.it", "it");
            TxtResourceManager fr = LanguageManager.InitLanguage("Test.Resources", "Test.strings.fr", "fr");

            Assert.Equal("Ciao", it.GetString("msg.hello"));
            // The Italian table has no msg.onlyEnglish and returns null, while the French one
            // returns the English text for keys it lacks, as "Hello" shows.
            Assert.Null(it.GetString("msg.onlyEnglish"));
            Assert.Equal("Hello", fr.GetString("msg.hello"));
            // A two-line text comes back with a real newline between the lines.
            Assert.Equal("one\ntwo", fr.GetString("msg.twoLines"));

            // a module's Localize: the master table first, then the module's own, else the key
            Assert.Equal("English only", BTUtil.GetStringFromMultipleDictionary("msg.onlyEnglish", it, fr));
            // Neither table has msg.none, so the key itself is returned.
            Assert.Equal("msg.none", BTUtil.GetStringFromMultipleDictionary("msg.none", it, fr));

            ((BTResourceManager)it).TextID = true;
            // With TextID set, the table returns the key instead of its text.
            Assert.Equal("msg.hello", it.GetString("msg.hello"));
        }
    }
}
