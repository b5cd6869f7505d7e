using System.Xml;
using BabelFish.ReaderCore;
using CalraVia.GUIMasterCommon;

namespace CalraVia.GUIDirector.BabelFishDataImport
{
    /// <summary>
    /// Base of the managers that import a BabelFish project (.mhz) into the project XML.
    /// </summary>
    internal abstract class BabelFishManager
    {
        #region Protected Members
        protected BabelFishReader _babelFishReader = null;
        protected XmlDocument _projectXml = null;
        protected string _projectNameTag = null;
        #endregion

        /// <summary>
        /// Create a new Manager instance.
        /// </summary>
        /// <param name="logFolder">Log folder</param>
        /// <param name="logLevel">Log level</param>
        /// <param name="babelfishTempPath">Temp path for all assumption folder</param>
        /// <param name="language">Custom language defined in param.xml of the MasterControl</param>
        /// <param name="prj">MasterControl Project</param>
        /// <param name="projectNameTag">Xpath of the node wich contains project name</param>
        internal BabelFishManager(
            string logFolder,
            int logLevel,
            string babelfishTempPath,
            string language,
            XmlDocument prj,
            string projectNameTag
            )
        {
            _projectXml = prj;
            _projectNameTag = projectNameTag;
        }

        /// <summary>
        /// System address of the KO 61 chosen by the import (for the SDC components).
        /// </summary>
        internal string SysAddress61 { get; set; }

        /// <summary>
        /// Open the BabelFish project to import. A file that is not a BabelFish project
        /// leaves the reader unset, and ManageDataImport then imports nothing.
        /// </summary>
        /// <param name="mhzFile">.mhz project file</param>
        /// <returns>True when the project has been opened</returns>
        internal bool OpenProject(string mhzFile)
        {
            try
            {
                _babelFishReader = new BabelFishReader(mhzFile);
            }
            catch (System.Exception ex)
            {
                LogManager.LogException(ex, "[BabelFishManager][OpenProject]");
                _babelFishReader = null;
            }
            return _babelFishReader != null;
        }

        /// <summary>
        /// Import the BabelFish project into the project XML.
        /// </summary>
        internal abstract void ManageDataImport();

        /// <summary>
        /// Release resources
        /// </summary>
        internal virtual void Dispose()
        {
            _babelFishReader = null;
        }
    }
}
