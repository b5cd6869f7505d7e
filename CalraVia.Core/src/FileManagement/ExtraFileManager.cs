using CalraVia.Core.Utils;

namespace CalraVia.Core.FileManagement
{
    /// <summary>
    /// Reads the content of the extras (password-protected archives) exchanged with a device
    /// </summary>
    public static class ExtraFileManager
    {
        /// <summary>
        /// Extract every file of an extra into destFolder
        /// </summary>
        public static void GetExtraContent(BTFileInfo extra, string destFolder, string password)
        {
            BTUtil.CreateFolder(destFolder);
            BTUtil.UnzipAll(extra.FullPath, password, destFolder);
        }
    }
}
