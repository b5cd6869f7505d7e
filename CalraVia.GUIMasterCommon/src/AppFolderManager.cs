/*
 * Keeps one process-wide table that maps each FolderTypes value to a Folder holding its path and
 * lifetime attribute, built lazily by Init on the first GetFolder or InitAppFolders call. Brand
 * and SwFriendlyNameWithVersion are read only during that build, so they must be set beforehand,
 * and later changes move no path. Every path is the brand and version subfolder of common
 * application data or a folder inside it, except the log folder, which lives under the user's
 * documents folder. The other methods look up paths through GetFolder, then create, wipe or copy
 * directories with BTUtil, turning failures into BTException codes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Security;

using CalraVia.Core.Exceptions;
using CalraVia.Core.Utils;

namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// Folder Manager class
    /// Manage the folder used by the application
    /// The folders are initialized on first use by calling the Init method.
    /// </summary>
    public class AppFolderManager
    {
        #region fields

        /// <summary>
        /// Both stay empty until Init runs; the registered paths are computed from them at that
        /// moment, so assigning them later does not reach the table.
        /// </summary>
        public static string MyDocumentsFolder = string.Empty;
        public static string AppDataFolder = string.Empty;
        
        //Map for store the folders types stores in the database
        private static readonly Dictionary<FolderTypes, Folder> _foldersDB = new Dictionary<FolderTypes, Folder>();

        /// <summary>
        /// Set only after every entry is added; GetFolder and InitAppFolders test it without the
        /// lock as a fast path.
        /// </summary>
        private static bool _inited;
        /// <summary>
        /// Makes concurrent first calls build the table once; a second Add of the same key would
        /// throw ArgumentException.
        /// </summary>
        private static readonly object _plock = new object();
        /// <summary>
        /// Used only to serialize access to _tempNameRandom, because System.Random is not
        /// thread-safe.
        /// </summary>
        private static object _padLock = new object();
        private static readonly Random _tempNameRandom = new Random();
        private static string _swFriendlyNameWithVersion;
        private static string _brand;

        #endregion

        #region Public Properties

        /// <summary>
        /// Must be assigned before the first GetFolder or InitAppFolders call, because Path.Combine
        /// in Init throws ArgumentNullException while this or Brand is still null.
        /// </summary>
        public static string SwFriendlyNameWithVersion
        {
            get { return _swFriendlyNameWithVersion; }
            set { _swFriendlyNameWithVersion = value; }
        }

        public static string Brand
        {
            get { return _brand; }
            set { _brand = value; }
        }

        #endregion

        #region Initiating the AppFolders

        /// <summary>
        /// Init the folders with the default values
        /// </summary>
        private static void Init()
        {
            lock (_plock)
            {
                // Tested again inside the lock because another thread may have finished Init
                // between the caller's unlocked test and taking the lock.
                if (_inited)
                {
                    return;
                }

                // Example: with Brand B and SwFriendlyNameWithVersion V this gives <Personal>\B\V,
                // and the next line gives <CommonApplicationData>\B\V.
                MyDocumentsFolder = Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), _brand), _swFriendlyNameWithVersion);
                AppDataFolder = Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), _brand), _swFriendlyNameWithVersion);

                // Twelve types are registered; any other value, such as CfgRestore or
                // ExchangeFolder, has no entry and makes GetFolder throw KeyNotFoundException.
                Folder newFolder = new Folder(FolderTypes.IniFolder, Path.Combine(AppDataFolder, "ini"), FolderAttributes.Permanent);
                _foldersDB.Add(newFolder.FolderType, newFolder);
                newFolder = new Folder(FolderTypes.TemporaryFolder, Path.Combine(AppDataFolder, "Temp"), FolderAttributes.Temporary);
                _foldersDB.Add(newFolder.FolderType, newFolder);
                newFolder = new Folder(FolderTypes.ServicePackFolder, Path.Combine(AppDataFolder, "sp_files"), FolderAttributes.Temporary);
                _foldersDB.Add(newFolder.FolderType, newFolder);
                newFolder = new Folder(FolderTypes.GuiTemplateWorkingFolder, Path.Combine(AppDataFolder, "guiTemplate"), FolderAttributes.Temporary);
                _foldersDB.Add(newFolder.FolderType, newFolder);
                newFolder = new Folder(FolderTypes.GuiTemplateWorkingFolderLocalizer, Path.Combine(AppDataFolder, "guiTemplateLoc"), FolderAttributes.Temporary);
                _foldersDB.Add(newFolder.FolderType, newFolder);
                newFolder = new Folder(FolderTypes.SkinContentFolder, Path.Combine(AppDataFolder, "skincontent"), FolderAttributes.Permanent);
                _foldersDB.Add(newFolder.FolderType, newFolder);
                newFolder = new Folder(FolderTypes.SkinsRepository, Path.Combine(AppDataFolder, "skinrepo"), FolderAttributes.Permanent);
                _foldersDB.Add(newFolder.FolderType, newFolder);
                newFolder = new Folder(FolderTypes.ProtocolTmp, Path.Combine(AppDataFolder, "protocolTmp"), FolderAttributes.Temporary);
                _foldersDB.Add(newFolder.FolderType, newFolder);
                newFolder = new Folder(FolderTypes.LpzContent, Path.Combine(AppDataFolder, "lpzContent"), FolderAttributes.Temporary);
                _foldersDB.Add(newFolder.FolderType, newFolder);
                newFolder = new Folder(FolderTypes.StaticResources, Path.Combine(AppDataFolder, "staticRes"), FolderAttributes.Permanent);
                _foldersDB.Add(newFolder.FolderType, newFolder);
                newFolder = new Folder(FolderTypes.LogFolder, Path.Combine(MyDocumentsFolder, "log"), FolderAttributes.Permanent);
                _foldersDB.Add(newFolder.FolderType, newFolder);
                // The root is Permanent, so InitAppFolders creates it but never empties it.
                newFolder = new Folder(FolderTypes.AppData, AppDataFolder, FolderAttributes.Permanent);
                _foldersDB.Add(newFolder.FolderType, newFolder);

                _inited = true;
            }
        }
        #endregion

        #region MiscMethods


        /// <summary>
        /// Alias names resolve as well, since Tmp and TemporaryFolder share the value 0x1 and
        /// therefore the dictionary key.
        /// </summary>
        public static string GetFolder(FolderTypes folderType)
        {
            if (!_inited)
            {
                Init();
            }

            return _foldersDB[folderType].Path;
        }
        /// <summary>
        /// Create the specified folder directory
        /// </summary>
        /// <param name="folder">The FolderType to Create</param>
        public static void CreateFolder(FolderTypes folder)
        {
            // The existing tree is deleted first, so the result is an empty directory; this call
            // also runs Init, which lets the next line index _foldersDB directly.
            ClearFolder(folder, BTUtil.DeleteOptions.DeleteTree);

            BTUtil.CreateFolder(_foldersDB[folder].Path);
        }

        /// <summary>
        /// Clear the contents of the specified folder
        /// </summary>
        /// <param name="folder">The FolderType to Clear</param>
        /// <param name="options">Delete options</param>
        public static void ClearFolder(FolderTypes folder, BTUtil.DeleteOptions options)
        {
            try
            {
                BTUtil.ClearFolder(GetFolder(folder), options);
            }
            catch (Exception ex)
            {
                // The original exception is only logged; callers receive BTException with
                // cantCancelTmpDir (code 1).
                LogManager.LogException(ex, "[AppFolderManager][ClearFolder]");
                throw new BTException((int)ErrorCodes.cantCancelTmpDir);
            }
        }

        /// <summary>
        /// Init the applications folders
        /// </summary>
        public static void InitAppFolders()
        {
            // A mask of zero excludes nothing, so every registered folder is processed.
            InitAppFolders(0);
        }

        /// <summary>
        /// Init the applications folders
        /// </summary>
        /// <param name="foldersToExclude">Folders Type to exclude from the initialization</param>
        public static void InitAppFolders(int foldersToExclude)
        {
            if (!_inited)
            {
                Init();
            }

            foreach (Folder folder in _foldersDB.Values)
            {
                // A folder is skipped only when all its bits are in the mask. Example: mask 0xC
                // (LogFolder | IniFolder) gives 0xC & 0x8 = 0x8 for IniFolder, so it is skipped,
                // while TemporaryFolder gives 0xC & 0x1 = 0 and is processed.
                if ((foldersToExclude & ((int)folder.FolderType)) != (int)folder.FolderType)
                {
                    // Temporary folders are emptied before being recreated; Permanent folders are
                    // only created, so their files survive.
                    if (folder.FolderAttribute == FolderAttributes.Temporary)
                    {
                        BTUtil.ClearFolder(folder.Path, BTUtil.DeleteOptions.DeleteTree);
                    }
                    BTUtil.CreateFolder(folder.Path);
                }
            }
        }

        /// <summary>
        /// Uninit the folders Only for Temporary folders
        /// </summary>
        public static void UninitAppFolders()
        {
            // Init is not called here, so before any initialization the table is empty and nothing
            // happens; cleared folders are not recreated.
            foreach (Folder folder in _foldersDB.Values)
            {
                if (folder.FolderAttribute == FolderAttributes.Temporary)
                {
                    BTUtil.ClearFolder(folder.Path, BTUtil.DeleteOptions.DeleteTree);
                }
            }
        }

        /// <summary>
        /// Copy a folder to the desired location
        /// </summary>
        /// <param name="sourceFolder">Source Folder</param>
        /// <param name="destFolder">Destination Folder</param>
        public static void CopyFolder(FolderTypes sourceFolder, FolderTypes destFolder)
        {
            try
            {
                BTUtil.CopyFolder(GetFolder(sourceFolder), GetFolder(destFolder));
            }
            catch (Exception)
            {
                // Any failure, from either lookup or the copy, becomes BTException with
                // unableToCopyFolder (code 4) without being logged.
                throw new BTException((int)ErrorCodes.unableToCopyFolder);
            }
        }

        /// <summary>
        /// Compute the path of a temporary directory in appdata directory with a name
        /// computed internally.
        /// </summary>
        /// <returns>
        /// the full path of the random temporary directory
        /// </returns>
        public static string CreateMyTempFolderName()
        {
            lock (_padLock)
            {
                // Only a path is built, named after a non-negative Random.Next value under the
                // TemporaryFolder path; no directory is created.
                return Path.Combine(GetFolder(FolderTypes.TemporaryFolder), _tempNameRandom.Next().ToString());
            }
        }


        #endregion
    }
}
