namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// Defines an Application Folder and its attributes
    /// </summary>
    public class Folder
    {
        #region fields

        private string _path;

        #endregion
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="folderType"> Type of folder </param>
        /// <param name="path">Folder Path</param>
        /// <param name="folderAttribute">Path Attribute</param>
        public Folder(FolderTypes folderType, string path, FolderAttributes folderAttribute)
        {
            _path = path;
            FolderAttribute = folderAttribute;
            FolderType = folderType;
        }

        #region Properties

        /// <summary>
        /// Get/set folder path
        /// </summary>
        public string Path
        {
            get { return _path; }
            set { _path = value; }
        }

        /// <summary>
        /// Get/set folder path attribute
        /// </summary>
        public FolderAttributes FolderAttribute { get; set; }

        /// <summary>
        /// Get/Set The Folder type
        /// </summary>
        public FolderTypes FolderType { get; set; }

        #endregion

        /// <summary>
        /// ToString
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            return _path;
        }
    }

}
