/*
 * Manages one device's project through an exchange folder named after the device's guid, whose
 * .xtz archives and unpacked dirs are the project's working copy. Opening a default project or a
 * project file fills that folder and the ProjectXmlManager, and sets the file name and status;
 * saving or exporting first rewrites the project-XML archive and each present dir's archive in the
 * exchange folder, then zips all of them into the chosen file. File name and status changes are
 * announced through events tagged with the guid, and Dispose deletes the exchange folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.FileManagement;
using CalraVia.Core.Resources;
using CalraVia.Core.Utils;
using CalraVia.GUIDirector.Localization;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIMasterCommon;
using CalraVia.SVM.Model;

namespace CalraVia.GUIDirector.DataFlow
{
    /// <summary>
    /// The project of one device: its XML (ProjectXmlManager), its file and status, and its extras
    /// (&lt;dir&gt;.xtz archives; the one of ExtraFilesWithRules.ProjectXmlDir holds project.xml) kept in
    /// the device's exchange folder &lt;plant data folder&gt;/&lt;guid&gt;. A project file is an archive of those extras.
    /// The dirs of the project extras (ExtraFilesWithRules.ProjectExtras) are also there, unpacked, for the panel.
    /// </summary>
    internal class DeviceDataFlowHelper
    {
        #region Constants

        private const string projectXmlFileName = "project.xml";
        private const string defaultProjectFileName = "default_project.xml";
        private const string extraExtension = ".xtz";
        /// <summary>
        /// One password is used for the project file archive and for each .xtz extra, both when
        /// writing and when reading them back.
        /// </summary>
        private const string extraPassword = "<EXTRA_PASSWORD>";

        #endregion

        #region Fields

        private readonly Guid _guid;
        private readonly DeviceAttributes _deviceAttributes;
        private readonly string _exchangeFolder;
        private readonly ProjectXmlManager _projectXmlManager;
        private ProjectStatus _projectStatus;
        private string _fileName;

        #endregion

        #region Events

        internal event ProjectFileNameChangedEventHandler ProjectFileNameChanged;
        internal event ProjectFileStatusChangedEventHandler ProjectFileStatusChanged;
        internal event ProjectXmlModifiedHandler ProjectXmlModified;
        internal event PropertyModifiedHandler ProjectNameModified;

        #endregion

        internal enum OpenProjectModes
        {
            Default,
            File
        }

        #region Constructor

        internal DeviceDataFlowHelper(string plantDataFolder, Guid guid, DeviceAttributes deviceAttributes)
        {
            _guid = guid;
            _deviceAttributes = deviceAttributes;
            // The guid keeps each device's exchange folder apart inside the shared plant data
            // folder.
            _exchangeFolder = Path.Combine(plantDataFolder, guid.ToString());
            BTUtil.CreateFolder(_exchangeFolder);
            // no file of its own until one is opened or saved (a device opened from a plant has none)
            _fileName = Localize.GetString("projectNotSaved");

            // ProjectXmlManager raises its events without a guid: they go on with this device's guid
            _projectXmlManager = new ProjectXmlManager(deviceAttributes);
            _projectXmlManager.ProjectXmlModified += (g, xml) => { if (ProjectXmlModified != null) ProjectXmlModified(_guid, xml); };
            _projectXmlManager.ProjectNameModified += (g, name) => { if (ProjectNameModified != null) ProjectNameModified(_guid, name); };
        }

        #endregion

        #region Open

        /// <summary>
        /// Opens the device's default project (default_project.xml in its data folder) as a new project.
        /// </summary>
        internal void TryOpenDefaultPrj(string projectName)
        {
            XmlDocument project = new XmlDocument();
            // The default project is loaded before the exchange folder is cleared, so a missing or
            // malformed default file throws and leaves the current extras in place.
            project.Load(Path.Combine(_deviceAttributes.DeviceFolder, defaultProjectFileName));
            ClearExchangeFolder();
            _projectXmlManager.SetProjectXml(project);
            // A null name keeps the name stored in the default project.
            if (projectName != null)
                _projectXmlManager.SetProjectName(projectName);

            // A new project has no file yet: the not-saved name and NotSaved status make the next
            // Save ask for a file.
            ResetFileName();
            SetNotSavedProjectStatus();
        }

        /// <summary>
        /// Opens a project file; a file that is not a project of this device throws a BTException.
        /// </summary>
        internal void TryOpenPrjFile(string file, string projectName)
        {
            // The archive is unpacked into a private temp folder, deleted in the finally whether
            // the open succeeds or throws.
            string tmpFolder = AppFolderManager.CreateMyTempFolderName();
            try
            {
                BTUtil.CreateFolder(tmpFolder);
                try
                {
                    // Any unzip failure, such as a wrong password or a file that is not an
                    // archive, is turned into the same not-a-project BTException.
                    BTUtil.UnzipAll(file, extraPassword, tmpFolder);
                }
                catch (Exception)
                {
                    throw new BTException(Localize.GetString("err.notAProject", file));
                }

                // False here means the archive holds no project-XML extra, or that extra has no
                // project.xml or unreadable XML.
                if (!FillFoldersFromProjectExtras(tmpFolder))
                    throw new BTException(Localize.GetString("err.notAProject", file));
            }
            finally
            {
                BTUtil.SafeDeleteDirectory(tmpFolder);
            }

            // The name is set on the manager directly, not through SetProjectName, so renaming on
            // open does not mark the project modified.
            if (projectName != null)
                _projectXmlManager.SetProjectName(projectName);

            // The opened file becomes the save target and its status Saved, so a later plain Save
            // rewrites it without a dialog.
            SetFileName(file);
            SetSavedProjectStatus();
        }

        /// <summary>
        /// Takes the extras of a project from folder (&lt;dir&gt;.xtz) into the exchange folder and loads its project XML.
        /// </summary>
        internal bool FillFoldersFromProjectExtras(string folder)
        {
            // The project-XML extra is required: without <ProjectXmlDir>.xtz in folder, nothing is
            // read and the exchange folder is left untouched.
            string projectExtra = Path.Combine(folder, _deviceAttributes.ExtraFilesWithRules.ProjectXmlDir + extraExtension);
            if (!File.Exists(projectExtra))
                return false;

            string tmpFolder = AppFolderManager.CreateMyTempFolderName();
            try
            {
                // Unpacks the project-XML extra into a temp folder only to read project.xml from
                // it; the .xtz itself is copied later as is.
                ExtraFileManager.GetExtraContent(new BTFileInfo(projectExtra, extraPassword), tmpFolder, extraPassword);
                string projectXml = Path.Combine(tmpFolder, projectXmlFileName);
                if (!File.Exists(projectXml))
                    return false;

                XmlDocument project = new XmlDocument();
                project.Load(projectXml);
                // Each present project extra is unpacked to dirs/<dir> in the temp folder, so the
                // copy below gives the exchange folder one unpacked <dir> folder per extra.
                string dirs = Path.Combine(tmpFolder, "dirs");
                foreach (ExtraItem item in _deviceAttributes.ExtraFilesWithRules.ProjectExtras)
                {
                    // Project extras missing from folder are skipped, so a project may carry only
                    // some of them.
                    string extra = Path.Combine(folder, item.Dir + extraExtension);
                    if (File.Exists(extra))
                        ExtraFileManager.GetExtraContent(new BTFileInfo(extra, extraPassword), Path.Combine(dirs, item.Dir), extraPassword);
                }

                // the project reads: only now its extras replace the kept ones
                ClearExchangeFolder();
                // All .xtz archives in folder are copied, including those that are not project
                // extras, overwriting same-named files.
                foreach (string extra in Directory.GetFiles(folder, "*" + extraExtension))
                    File.Copy(extra, Path.Combine(_exchangeFolder, Path.GetFileName(extra)), true);
                if (Directory.Exists(dirs))
                    BTUtil.CopyFolder(dirs, _exchangeFolder);
                // The XML is handed to the manager only after the exchange folder is filled, so
                // both reflect the same project.
                _projectXmlManager.SetProjectXml(project);
                return true;
            }
            catch (Exception ex) when (ex is XmlException || ex is Ionic.Zip.ZipException)
            {
                // Only XML and zip errors become false; other exceptions, such as IO errors,
                // propagate to the caller.
                return false;
            }
            finally
            {
                BTUtil.SafeDeleteDirectory(tmpFolder);
            }
        }

        #endregion

        #region Save, export, import

        internal void Save(Control sender, bool isSaveAs, out bool dialogResponseIsCancel, out bool dialogResponseIsNo)
        {
            // A save never asks for confirmation; the out flags report only whether the file
            // dialog was cancelled.
            Export(sender, false, isSaveAs, out dialogResponseIsCancel, out dialogResponseIsNo);
        }

        internal void Export(Control parent, bool isConfirmAsked, bool isSaveAs, out bool dialogResponseIsCancel, out bool dialogResponseIsNo)
        {
            dialogResponseIsCancel = false;
            dialogResponseIsNo = false;

            if (isConfirmAsked)
            {
                // Yes/No/Cancel: No and Cancel both end without writing, and the out flags let the
                // caller tell them apart.
                DialogResult response = MessageBox.Show(parent, Localize.GetString("confirmMessage", _fileName), AppAttributes.SoftwareFriendlyName, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning);
                dialogResponseIsCancel = response == DialogResult.Cancel;
                dialogResponseIsNo = response == DialogResult.No;
                if (response != DialogResult.Yes)
                    return;
            }

            string fileName = _fileName;
            // The dialog appears only when the project has no file yet or Save As was asked; a
            // saved project rewrites its current file.
            if (!IsSaved() || isSaveAs)
            {
                using (SaveFileDialog dialog = new SaveFileDialog())
                {
                    dialog.Filter = Localize.GetString("projectFilter");
                    string projectName;
                    // The dialog proposes the project name as file name only when the manager has
                    // one.
                    if (GetProjectName(out projectName))
                        dialog.FileName = projectName;
                    // Closing the dialog is reported as Cancel, and neither file name nor status
                    // changes.
                    if (dialog.ShowDialog(parent) != DialogResult.OK)
                    {
                        dialogResponseIsCancel = true;
                        return;
                    }
                    fileName = dialog.FileName;
                }
            }

            // Name and status change only after the file has been written, so a failed write
            // leaves them as they were.
            WriteProjectFile(fileName);
            SetFileName(fileName);
            SetSavedProjectStatus();
        }

        internal void Import(Control parent)
        {
            using (OpenFileDialog dialog = new OpenFileDialog())
            {
                dialog.Filter = Localize.GetString("projectFilter");
                if (dialog.ShowDialog(parent) != DialogResult.OK)
                    return;

                // A null project name keeps the imported project's own name.
                TryOpenPrjFile(dialog.FileName, null);
            }
        }

        private void WriteProjectFile(string fileName)
        {
            string tmpFolder = AppFolderManager.CreateMyTempFolderName();
            try
            {
                BTUtil.CreateFolder(tmpFolder);
                ExportVariableExtras(tmpFolder);
                // The old file is deleted first so the zip starts a new archive instead of
                // changing the existing one.
                if (File.Exists(fileName))
                    File.Delete(fileName);
                // Only the .xtz files gathered in the temp folder go into the project file.
                BTUtil.Zip(fileName, extraPassword, tmpFolder, "*" + extraExtension);
            }
            finally
            {
                BTUtil.SafeDeleteDirectory(tmpFolder);
            }
        }

        /// <summary>
        /// Writes the project's extras (&lt;dir&gt;.xtz, the project XML included) into folder.
        /// </summary>
        internal void ExportVariableExtras(string folder)
        {
            // Rewrites the exchange archives first so the copies carry the current project XML and
            // dirs, not the ones from the last open.
            CreateProjectExtraInExchange();
            foreach (string extra in Directory.GetFiles(_exchangeFolder, "*" + extraExtension))
                File.Copy(extra, Path.Combine(folder, Path.GetFileName(extra)), true);
        }

        #endregion

        #region Exchange folder

        /// <summary>
        /// The folder the panel works in: the project extras' dirs are in it.
        /// </summary>
        internal string WorkingFolder
        {
            get { return _exchangeFolder; }
        }

        /// <summary>
        /// Writes the project XML as its extra (&lt;ProjectXmlDir&gt;.xtz), and each project extra's dir as &lt;dir&gt;.xtz,
        /// into the exchange folder.
        /// </summary>
        internal void CreateProjectExtraInExchange()
        {
            string tmpFolder = AppFolderManager.CreateMyTempFolderName();
            try
            {
                BTUtil.CreateFolder(tmpFolder);
                GetProjectXml().Save(Path.Combine(tmpFolder, projectXmlFileName));
                // The project-XML extra is replaced each time, so it always holds the XML from
                // GetProjectXml at this call.
                string extra = Path.Combine(_exchangeFolder, _deviceAttributes.ExtraFilesWithRules.ProjectXmlDir + extraExtension);
                if (File.Exists(extra))
                    File.Delete(extra);
                BTUtil.Zip(extra, extraPassword, tmpFolder, projectXmlFileName);
                foreach (ExtraItem item in _deviceAttributes.ExtraFilesWithRules.ProjectExtras)
                {
                    string dir = Path.Combine(_exchangeFolder, item.Dir);
                    // A project extra whose dir is absent keeps any .xtz already in the exchange
                    // folder unchanged.
                    if (!Directory.Exists(dir))
                        continue;
                    // Deleting the old archive before zipping keeps files removed from the dir out
                    // of the new archive.
                    BTUtil.SafeDeleteFile(dir + extraExtension);
                    BTUtil.Zip(dir + extraExtension, extraPassword, dir, "*");
                }
            }
            finally
            {
                BTUtil.SafeDeleteDirectory(tmpFolder);
            }
        }

        /// <summary>
        /// Keeps an extra received from the device in the exchange folder.
        /// </summary>
        internal void SaveExtraToExchangeFolder(BTFileInfo finfo)
        {
            // Overwrites an extra of the same file name already in the exchange folder.
            File.Copy(finfo.FullPath, Path.Combine(_exchangeFolder, Path.GetFileName(finfo.FullPath)), true);
        }

        /// <summary>
        /// The extras to download: the project's and those the device's download list names.
        /// </summary>
        internal List<BTFileInfo> GetBTFileInfoListForDownload()
        {
            // Rebuilds the exchange archives first so the download sends the current project XML
            // and dirs.
            CreateProjectExtraInExchange();
            List<BTFileInfo> files = new List<BTFileInfo>();
            foreach (string extra in Directory.GetFiles(_exchangeFolder, "*" + extraExtension))
            {
                BTFileInfo info = new BTFileInfo(extra, extraPassword);
                info.CreateExtraXMLFileInfo();
                // The project-XML extra always goes; any other extra goes only if the device's
                // download list names its dir, the rest stay in the exchange folder.
                if (info.ExtraXmlInfo.Dir == _deviceAttributes.ExtraFilesWithRules.ProjectXmlDir
                    || _deviceAttributes.ExtraFilesWithRules.DownloadExtraListContainsDir(info.ExtraXmlInfo.Dir))
                    files.Add(info);
            }

            return files;
        }

        private void ClearExchangeFolder()
        {
            // Deleting and recreating empties the folder while keeping its path for later use.
            BTUtil.SafeDeleteDirectory(_exchangeFolder);
            BTUtil.CreateFolder(_exchangeFolder);
        }

        #endregion

        #region Project XML

        internal XmlDocument GetProjectXml()
        {
            return _projectXmlManager.GetProjectXml();
        }

        /// <summary>
        /// The project XML as the panel, an import or an upload has changed it.
        /// </summary>
        internal void SetProjectXmlFromPanel(XmlDocument projectXml)
        {
            // Replaces the XML without changing file status; marking it modified is left to the
            // caller.
            _projectXmlManager.SetProjectXml(projectXml);
        }

        internal bool GetProjectName(out string projectName)
        {
            return _projectXmlManager.GetProjectName(out projectName);
        }

        internal void SetProjectName(string projectName)
        {
            // Marks modified only when the manager reports that the name was set.
            if (_projectXmlManager.SetProjectName(projectName))
                SetModifiedProjectStatus();
        }

        internal string GetDeviceLanguage()
        {
            return _projectXmlManager.GetDeviceLanguage();
        }

        internal void SetDeviceLanguage(string deviceLanguage)
        {
            _projectXmlManager.SetDeviceLanguage(deviceLanguage);
        }

        internal string GetTimeZone()
        {
            return _projectXmlManager.GetTimeZone();
        }

        internal bool? GetProjectValidity()
        {
            return _projectXmlManager.GetProjectValidity();
        }

        internal bool GetPEEnabled(out string value) { return _projectXmlManager.GetPEEnabled(out value); }

        internal bool GetPEBaseAddress(out string value) { return _projectXmlManager.GetPEBaseAddress(out value); }

        internal bool GetPELowAddress(out string value) { return _projectXmlManager.GetPELowAddress(out value); }

        internal bool GetPEHighAddress(out string value) { return _projectXmlManager.GetPEHighAddress(out value); }

        internal bool GetPIEnabled(out string value) { return _projectXmlManager.GetPIEnabled(out value); }

        internal bool GetPIBaseAddress(out string value) { return _projectXmlManager.GetPIBaseAddress(out value); }

        internal bool GetPILowAddress(out string value) { return _projectXmlManager.GetPILowAddress(out value); }

        internal bool GetPIHighAddress(out string value) { return _projectXmlManager.GetPIHighAddress(out value); }

        #endregion

        #region Device

        internal DeviceTypeIdentifier GetDeviceType()
        {
            return _deviceAttributes.DeviceType;
        }

        internal Guid GetGuid()
        {
            return _guid;
        }

        internal DeviceAttributes GetDeviceAttributes()
        {
            return _deviceAttributes;
        }

        internal TxtResourceManager GetResourceManager()
        {
            // Returns the application-wide resource manager, the same for each device.
            return Localize.ApplicationResourceManager;
        }

        #endregion

        #region File name and status

        internal void SetFileName(string fileName)
        {
            _fileName = fileName;
            RaiseProjectFileNameChanged();
        }

        internal void ResetFileName()
        {
            _fileName = Localize.GetString("projectNotSaved");
            RaiseProjectFileNameChanged();
        }

        internal void ResetFileNameWithChecks()
        {
            // Resets the name only while the NotSaved flag is set; a project that has a file keeps
            // its name.
            if ((_projectStatus & ProjectStatus.NotSaved) == ProjectStatus.NotSaved)
                ResetFileName();
        }

        internal bool IsModified()
        {
            return (_projectStatus & ProjectStatus.Modified) == ProjectStatus.Modified;
        }

        internal bool IsSaved()
        {
            return (_projectStatus & ProjectStatus.Saved) == ProjectStatus.Saved;
        }

        internal void SetNotSavedProjectStatus()
        {
            // Assigning, not OR-ing, drops a Modified flag, so a new project starts unmodified.
            _projectStatus = ProjectStatus.NotSaved;
            RaiseProjectFileStatusChanged();
        }

        internal void SetSavedProjectStatus()
        {
            // Also clears Modified, so a write or an open leaves the project Saved only.
            _projectStatus = ProjectStatus.Saved;
            RaiseProjectFileStatusChanged();
        }

        internal void SetModifiedProjectStatus()
        {
            // OR-ing keeps the other flags: a Saved project becomes Saved|Modified, so IsSaved
            // stays true and Save still rewrites the same file.
            _projectStatus |= ProjectStatus.Modified;
            RaiseProjectFileStatusChanged();
        }

        internal void ResetModifiedProjectStatus()
        {
            // Clears only Modified; Saved or NotSaved stays as it was.
            _projectStatus &= ~ProjectStatus.Modified;
            RaiseProjectFileStatusChanged();
        }

        internal void UpdateFileNameAndStatus()
        {
            RaiseProjectFileNameChanged();
            RaiseProjectFileStatusChanged();
        }

        private void RaiseProjectFileNameChanged()
        {
            if (ProjectFileNameChanged != null)
                ProjectFileNameChanged(_fileName, _guid);
        }

        private void RaiseProjectFileStatusChanged()
        {
            if (ProjectFileStatusChanged != null)
                ProjectFileStatusChanged(_projectStatus, _guid);
        }

        #endregion

        internal void Dispose()
        {
            // The exchange folder and all its extras are removed, so the object is not to be used
            // after this call.
            BTUtil.SafeDeleteDirectory(_exchangeFolder);
        }
    }
}
