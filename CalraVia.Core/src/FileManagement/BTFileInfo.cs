using System;
using System.IO;

namespace CalraVia.Core.FileManagement
{
    /// <summary>
    /// A file that goes to or comes from a device: its path, the password of its archive, its
    /// kind, and the extra's description when it is one.
    /// </summary>
    public class BTFileInfo
    {
        public enum BTFileType
        {
            GenericType = 0,
            ConfigurationType = 1,
            ExtraType = 2
        }

        public const string ConfigurationFileName = "conf.zip";

        public string FullPath { get; set; }

        public string Password { get; set; }

        public BTFileType FileType { get; set; }

        public ExtraXmlInfo ExtraXmlInfo { get; set; }

        public BTFileInfo()
        {
        }

        /// <summary>
        /// A file on disk; "conf.zip" is the device's configuration, an ".xtz" archive is an extra.
        /// </summary>
        public BTFileInfo(string fullPath, string password)
        {
            FullPath = fullPath;
            Password = password;
            string name = Path.GetFileName(fullPath);
            if (string.Equals(name, ConfigurationFileName, StringComparison.OrdinalIgnoreCase))
                FileType = BTFileType.ConfigurationType;
            else if (string.Equals(Path.GetExtension(name), ".xtz", StringComparison.OrdinalIgnoreCase))
                FileType = BTFileType.ExtraType;
        }

        /// <summary>Describes the file as an extra whose folder is the file's name without extension.</summary>
        public void CreateExtraXMLFileInfo()
        {
            ExtraXmlInfo = new ExtraXmlInfo { Dir = Path.GetFileNameWithoutExtension(FullPath) };
        }
    }
}
