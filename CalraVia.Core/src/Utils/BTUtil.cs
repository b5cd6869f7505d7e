using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Xml;

using CalraVia.Core.Resources;
using Ionic.Zip;

namespace CalraVia.Core.Utils
{
    /// <summary>
    /// Folder, file, zip, image and resource helpers shared by the modules
    /// </summary>
    public static class BTUtil
    {
        #region DeleteOptions

        /// <summary>
        /// How ClearFolder clears a folder
        /// </summary>
        public enum DeleteOptions
        {
            // Delete the files of the folder, keep its subfolders
            DeleteFiles,

            // Delete the folder with all its content
            DeleteTree
        }

        #endregion

        #region Fields

        private const string ProjectValidityAttribute = "projectValidity";

        private static readonly Dictionary<string, List<Image>> _images = new Dictionary<string, List<Image>>();

        #endregion

        #region Folders and files

        /// <summary>
        /// Create a folder (and its parents) if it does not exist
        /// </summary>
        public static void CreateFolder(string path)
        {
            Directory.CreateDirectory(path);
        }

        /// <summary>
        /// Clear a folder: DeleteTree removes the folder itself, DeleteFiles only its files
        /// </summary>
        public static void ClearFolder(string path, DeleteOptions options)
        {
            if (!Directory.Exists(path))
            {
                return;
            }

            if (options == DeleteOptions.DeleteTree)
            {
                Directory.Delete(path, true);
            }
            else
            {
                foreach (string file in Directory.GetFiles(path))
                {
                    File.Delete(file);
                }
            }
        }

        /// <summary>
        /// Copy a folder with all its content into another one
        /// </summary>
        public static void CopyFolder(string sourceFolder, string destFolder)
        {
            Directory.CreateDirectory(destFolder);
            foreach (string file in Directory.GetFiles(sourceFolder))
            {
                File.Copy(file, Path.Combine(destFolder, Path.GetFileName(file)), true);
            }
            foreach (string folder in Directory.GetDirectories(sourceFolder))
            {
                CopyFolder(folder, Path.Combine(destFolder, Path.GetFileName(folder)));
            }
        }

        /// <summary>
        /// Write a stream to a file
        /// </summary>
        public static void Copy(Stream source, string destFile)
        {
            using (FileStream fs = File.Create(destFile))
            {
                source.CopyTo(fs);
            }
        }

        /// <summary>
        /// Delete a folder and its content; errors are ignored
        /// </summary>
        public static void SafeDeleteDirectory(string path)
        {
            try
            {
                if (Directory.Exists(path))
                {
                    Directory.Delete(path, true);
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Delete a file; errors are ignored
        /// </summary>
        public static void SafeDeleteFile(string path)
        {
            try
            {
                if (File.Exists(path))
                {
                    File.Delete(path);
                }
            }
            catch (Exception)
            {
            }
        }

        #endregion

        #region Zip

        /// <summary>
        /// Zip the files of a folder (and its subfolders) that match a pattern, keeping their relative paths
        /// </summary>
        public static void Zip(string zipFile, string password, string folder, string filePattern)
        {
            string root = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            using (ZipFile zip = new ZipFile())
            {
                if (!String.IsNullOrEmpty(password))
                {
                    zip.Password = password;
                }

                foreach (string file in Directory.GetFiles(folder, filePattern, SearchOption.AllDirectories))
                {
                    string relativeDir = Path.GetDirectoryName(Path.GetFullPath(file)) + Path.DirectorySeparatorChar;
                    relativeDir = relativeDir.Length > root.Length ? relativeDir.Substring(root.Length) : string.Empty;
                    zip.AddFile(file, relativeDir);
                }

                zip.Save(zipFile);
            }
        }

        /// <summary>
        /// Extract from a zip the entry named fileName (every entry when empty) into destFolder;
        /// flatten drops the entries' folders
        /// </summary>
        public static void Unzip(string zipFile, string password, string destFolder, string fileName, bool flatten)
        {
            using (ZipFile zip = ZipFile.Read(zipFile))
            {
                zip.FlattenFoldersOnExtract = flatten;
                foreach (ZipEntry entry in zip)
                {
                    if (String.IsNullOrEmpty(fileName)
                        || String.Equals(Path.GetFileName(entry.FileName), fileName, StringComparison.OrdinalIgnoreCase))
                    {
                        if (String.IsNullOrEmpty(password))
                        {
                            entry.Extract(destFolder, ExtractExistingFileAction.OverwriteSilently);
                        }
                        else
                        {
                            entry.ExtractWithPassword(destFolder, ExtractExistingFileAction.OverwriteSilently, password);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Extract every entry of a zip into destFolder
        /// </summary>
        public static void UnzipAll(string zipFile, string password, string destFolder)
        {
            Unzip(zipFile, password, destFolder, string.Empty, false);
        }

        #endregion

        #region Assemblies

        /// <summary>
        /// Find an assembly that the runtime cannot resolve in the given folders
        /// </summary>
        public static Assembly ResolveAssembly(object sender, ResolveEventArgs args, List<string> locations)
        {
            string fileName = new AssemblyName(args.Name).Name + ".dll";
            if (locations != null)
            {
                foreach (string location in locations)
                {
                    string path = Path.Combine(location, fileName);
                    if (File.Exists(path))
                    {
                        return Assembly.LoadFrom(path);
                    }
                }
            }
            return null;
        }

        #endregion

        #region Resources

        /// <summary>
        /// The text of a key from the first table that has it (null tables are skipped);
        /// the key itself when no table has it
        /// </summary>
        public static string GetStringFromMultipleDictionary(string key, TxtResourceManager first, TxtResourceManager second)
        {
            string value = null;
            if (first != null)
            {
                value = first.GetString(key);
            }
            if (value == null && second != null)
            {
                value = second.GetString(key);
            }
            return value ?? key;
        }

        #endregion

        #region Images

        /// <summary>
        /// Load an image without keeping its file open; the image is kept for the caller
        /// until SafeDisposeImages. Null when the file cannot be read.
        /// </summary>
        public static Image SafeLoadImage(string callerId, string path)
        {
            try
            {
                Image image;
                using (MemoryStream ms = new MemoryStream(File.ReadAllBytes(path)))
                using (Image fromFile = Image.FromStream(ms))
                {
                    image = new Bitmap(fromFile);
                }

                lock (_images)
                {
                    List<Image> list;
                    if (!_images.TryGetValue(callerId, out list))
                    {
                        list = new List<Image>();
                        _images.Add(callerId, list);
                    }
                    list.Add(image);
                }
                return image;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Dispose every image loaded for the caller
        /// </summary>
        public static void SafeDisposeImages(string callerId)
        {
            List<Image> list;
            lock (_images)
            {
                if (!_images.TryGetValue(callerId, out list))
                {
                    return;
                }
                _images.Remove(callerId);
            }

            foreach (Image image in list)
            {
                try
                {
                    image.Dispose();
                }
                catch (Exception)
                {
                }
            }
        }

        #endregion

        #region Project validity

        /// <summary>
        /// Store the validity of a project in its XML (an attribute of the root element)
        /// </summary>
        public static void SetProjectValidity(XmlDocument projectXml, bool validity)
        {
            projectXml.DocumentElement.SetAttribute(ProjectValidityAttribute, validity ? "true" : "false");
        }

        /// <summary>
        /// The validity stored in a project XML, null when never stored
        /// </summary>
        public static bool? GetProjectValidity(XmlDocument projectXml)
        {
            if (projectXml == null || projectXml.DocumentElement == null
                || !projectXml.DocumentElement.HasAttribute(ProjectValidityAttribute))
            {
                return null;
            }
            return projectXml.DocumentElement.GetAttribute(ProjectValidityAttribute) == "true";
        }

        #endregion
    }
}
