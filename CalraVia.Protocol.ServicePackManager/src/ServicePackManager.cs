using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Utils;
using CalraVia.Protocol.ServicePackManager.Providers;

namespace CalraVia.Protocol.ServicePackManager
{
    /// <summary>
    /// Opens a service pack (a zip, possibly with a password) for the firmware providers.
    /// </summary>
    public static class ServicePackManager
    {
        /// <summary>
        /// Extracts the service pack into destinationFolder and returns the file named by
        /// searchName (a name or a pattern such as "*.MOT", matched without regard to case, in the
        /// folder and below); with no searchName it returns destinationFolder.
        /// </summary>
        /// <param name="spProvider">the kind of service pack</param>
        /// <param name="zipFileFullPath">the zip; when empty, destinationFolder already holds the files</param>
        /// <param name="zipPassword">the zip's password, or empty</param>
        /// <param name="destinationFolder">where the files go</param>
        /// <param name="canRemoveAndCreateDestFolder">whether destinationFolder may be emptied first</param>
        /// <param name="searchName">the file wanted, or null</param>
        public static string GetFilePathname(ServicePackProvider spProvider,
            string zipFileFullPath,
            string zipPassword,
            string destinationFolder,
            bool canRemoveAndCreateDestFolder,
            string searchName)
        {
            if (!string.IsNullOrEmpty(zipFileFullPath))
            {
                if (!File.Exists(zipFileFullPath))
                    throw new BTException(BTException.glcErrInvalDevConfigParam, "Service pack not found: " + zipFileFullPath);
                if (canRemoveAndCreateDestFolder)
                    BTUtil.SafeDeleteDirectory(destinationFolder);
                BTUtil.CreateFolder(destinationFolder);
                try
                {
                    BTUtil.UnzipAll(zipFileFullPath, zipPassword, destinationFolder);
                }
                catch (Exception ex)
                {
                    throw new BTException(BTException.glcErrInvalDevConfigParam, "Cannot open service pack " + zipFileFullPath + ": " + ex.Message);
                }
            }

            if (string.IsNullOrEmpty(searchName))
                return destinationFolder;

            string pattern = "^" + Regex.Escape(searchName).Replace("\\*", ".*").Replace("\\?", ".") + "$";
            string[] found = Directory.GetFiles(destinationFolder, "*", SearchOption.AllDirectories)
                .Where(f => Regex.IsMatch(Path.GetFileName(f), pattern, RegexOptions.IgnoreCase))
                .ToArray();
            if (found.Length != 1)
                throw new BTException(BTException.glcErrInvalDevConfigParam, "Expected one file " + searchName + " in the service pack, found " + found.Length);
            return found[0];
        }
    }
}
