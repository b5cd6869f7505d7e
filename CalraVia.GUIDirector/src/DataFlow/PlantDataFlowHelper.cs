/*
 * Keeps the working state for a plant made of several device projects: one DeviceDataFlowHelper
 * per device guid, a PlantFileManager for the plant file, and a working folder under the
 * application data folder that is wiped at construction and again on new or opened plants. Callers
 * reach the single instance through GetInstance, add or open devices, and pick the active device
 * with SetCurrentGuid. Most per-project calls then route to the helper of that current guid, and
 * do nothing or return a default when no guid is set. Plant file manager events are forwarded as
 * they come, while file name and status events from device helpers pass on only for the current
 * guid. PlantDevice is the flat snapshot of a device's settings that the plant file manager
 * stores, compared by guid alone.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Xml;
using CalraVia.Core.FileManagement;
using CalraVia.Core.Resources;
using CalraVia.GUI.PlantManager.Model;
using CalraVia.GUIMasterCommon;
using calravia.GUIMaster.Common;
using System.IO;
using CalraVia.Core.Utils;
using CalraVia.SVM.Model;

namespace CalraVia.GUIDirector.DataFlow
{
    /// <summary>
    /// this class holds the project folder (main, imagefolder etc) handling state machine for using new mulitple project flow of
    /// director, contrary to older singleproject flow
    /// </summary>
    class PlantDataFlowHelper
    {
        #region Private Members

        /// <summary>
        /// Name of the subfolder under AppFolderManager.AppDataFolder that holds plant.xml and is
        /// handed to each device helper as its base folder.
        /// </summary>
        private const string _multiProjectDataFlowSubFolder = "plantData";

        /// <summary>
        /// Guid of the active device project; Guid.Empty means none is active, which
        /// IsAProjectOpened and every current-project method check first.
        /// </summary>
        private Guid _currentGuid;

        private readonly string _multiProjectDataFlowFolder;
        private PlantFileManager _plantFileManager;

        /// <summary>
        /// One helper per device guid. Entries are added only by CreateDeviceDataFlowHelper, which
        /// throws on a duplicate guid, and removed by DisposeDevice or ClearGuidDictionary.
        /// </summary>
        private readonly Dictionary<Guid, DeviceDataFlowHelper> _dictGuidDataFlow = new Dictionary<Guid, DeviceDataFlowHelper>();

        /// <summary>
        /// Fixed location of the plant file inside the working folder; the constructor gives this
        /// path to PlantFileManager.
        /// </summary>
        internal string PlantXmlFullPath
        {
            get { return Path.Combine(_multiProjectDataFlowFolder, "plant.xml"); }
        }

        #endregion

        /// <summary>
        /// Kept in step with _currentGuid by SetCurrentDataFlowHelper; it is null when no guid is
        /// set or when the set guid has no helper, even though IsAProjectOpened may then be true.
        /// </summary>
        internal DeviceDataFlowHelper CurrentDeviceDataFlowHelper { get; private set; }

        /// <summary>
        /// Null when there is no current helper, so callers must check the result before use.
        /// </summary>
        internal DeviceAttributes CurrentDeviceAttribute
        {
            get { return CurrentDeviceDataFlowHelper != null ? CurrentDeviceDataFlowHelper.GetDeviceAttributes() : null; }
        }

        #region Delegates

        /// <summary>
        /// The plant events below are raised only by the handlers that forward PlantFileManager
        /// events, with the sender and arguments passed on unchanged.
        /// </summary>
        internal event EventHandler PlantSaving;
        internal event EventHandler PlantSaved;
        internal event PlantFileStatusChangedEventHandler PlantFileStatusChanged;
        internal event PlantFileNameChangedEventHandler PlantFileNameChanged;
        internal event DevicesListChangedEvent DevicesListChanged;
        internal event DeviceServicePackMissingEventHandler DeviceServicePackMissing;

        /// <summary>
        /// The project events below come from device helper events; the file name and status ones
        /// are filtered to the current guid, the XML and name ones are forwarded for every device.
        /// </summary>
        internal event ProjectFileStatusChangedEventHandler ProjectFileStatusChanged;
        internal event ProjectFileNameChangedEventHandler ProjectFileNameChanged;
        internal event ProjectXmlModifiedHandler ProjectXmlModified;
        internal event PropertyModifiedHandler ProjectNameModified;

        #endregion

        #region Init Methods

        private static object _lockObj = new object();  // SINGLETON_IMPLEMENT

        private static PlantDataFlowHelper _instance;
        /// <summary>
        /// Creates the instance on the first call under _lockObj, so concurrent first calls get the
        /// same object; later calls return the cached one.
        /// </summary>
        internal static PlantDataFlowHelper GetInstance()
        {
            // SINGLETON_IMPLEMENT: START
            PlantDataFlowHelper result;
            lock (_lockObj)
            {
                result = (_instance ?? (_instance = new PlantDataFlowHelper()));
            }

            return result;
            // SINGLETON_IMPLEMENT: END
        }

        /// <summary>
        /// Only drops the cached reference, so the next GetInstance builds a new instance, which
        /// wipes and recreates the working folder; the old instance is not disposed here.
        /// </summary>
        internal static void ReleaseInstance()
        {
            _instance = null;
        }

        /// <summary>
        /// Order matters: the folder path must exist before the folder is recreated and before
        /// PlantFileManager is given plant.xml inside it; ResetCurrentGuid starts with no active
        /// project and a null current helper.
        /// </summary>
        private PlantDataFlowHelper()
        {
            _multiProjectDataFlowFolder = Path.Combine(AppFolderManager.AppDataFolder, _multiProjectDataFlowSubFolder);

            CreatePlantDataFolder();

            ResetCurrentGuid();

            _plantFileManager = new PlantFileManager(PlantXmlFullPath);

            AssignPlantFileManagerEvents();
        }

        /// <summary>
        /// The null guard covers the time after DisposeFileManager has cleared the field.
        /// </summary>
        private void AssignPlantFileManagerEvents()
        {
            if (_plantFileManager == null) return;

            _plantFileManager.PlantFileNameChanged += _plantFileManager_PlantFileNameChanged;
            _plantFileManager.PlantFileStatusChanged += _plantFileManager_PlantFileStatusChanged;
            _plantFileManager.PlantSaved += _plantFileManager_PlantSaved;
            _plantFileManager.PlantSaving += _plantFileManager_PlantSaving;
            _plantFileManager.DevicesListChanged += _plantFileManager_DevicesListChanged;
            _plantFileManager.DeviceServicePackMissing += _plantFileManager_DeviceServicePackMissing;
        }

        /// <summary>
        /// Removes exactly the handlers that AssignPlantFileManagerEvents added, so the disposed
        /// manager keeps no reference back to this instance.
        /// </summary>
        private void UnassignPlantFileManagerEvents()
        {
            if (_plantFileManager == null) return;

            _plantFileManager.PlantFileNameChanged -= _plantFileManager_PlantFileNameChanged;
            _plantFileManager.PlantFileStatusChanged -= _plantFileManager_PlantFileStatusChanged;
            _plantFileManager.PlantSaved -= _plantFileManager_PlantSaved;
            _plantFileManager.PlantSaving -= _plantFileManager_PlantSaving;
            _plantFileManager.DevicesListChanged -= _plantFileManager_DevicesListChanged;
            _plantFileManager.DeviceServicePackMissing -= _plantFileManager_DeviceServicePackMissing;
        }

        /// <summary>
        /// This and the forwarding handlers below do nothing when no one is subscribed to the
        /// matching outer event.
        /// </summary>
        void _plantFileManager_PlantSaving(object sender, EventArgs e)
        {
            if (PlantSaving != null) { PlantSaving(sender, e); }
        }

        void _plantFileManager_DevicesListChanged(List<PlantDevice> devices)
        {
            if (DevicesListChanged != null) { DevicesListChanged(devices); }
        }

        void _plantFileManager_PlantSaved(object sender, EventArgs e)
        {
            if (PlantSaved != null) { PlantSaved(sender, e);}
        }

        void _plantFileManager_PlantFileStatusChanged(ProjectStatus projectStatus)
        {
            if (PlantFileStatusChanged != null) 
                PlantFileStatusChanged(projectStatus); 
        }

        void _plantFileManager_PlantFileNameChanged(string fileName)
        {
            if (PlantFileNameChanged != null) 
                PlantFileNameChanged(fileName);
        }

        private void _plantFileManager_DeviceServicePackMissing(string deviceType)
        {
            if (DeviceServicePackMissing != null) 
                DeviceServicePackMissing(deviceType);
        }

        #endregion

        private bool ExistsDevice(Guid guid)
        {
            return _dictGuidDataFlow.ContainsKey(guid);
        }

        /// <summary>
        /// Returns null rather than throwing for an unknown guid; Export and Import use that to do
        /// nothing.
        /// </summary>
        internal DeviceDataFlowHelper GetDeviceDataFlowHelper(Guid guid)
        {
            if(!ExistsDevice(guid))
                return null;

            return _dictGuidDataFlow[guid];
        }

        private DeviceDataFlowHelper GetDeviceDataFlowHelper()
        {
            return GetDeviceDataFlowHelper(_currentGuid);
        }

        /// <summary>
        /// Deletes the folder with its contents and creates it again empty, so any earlier device
        /// data in it is lost; called at construction, in OpenPlant and in NewPlant.
        /// </summary>
        private void CreatePlantDataFolder()
        {
            BTUtil.SafeDeleteDirectory(_multiProjectDataFlowFolder);

            BTUtil.CreateFolder(_multiProjectDataFlowFolder);
        }

        /// <summary>
        /// Events are detached before disposing so no late event from the manager reaches this
        /// instance; setting the field to null makes a second call return early.
        /// </summary>
        private void DisposeFileManager()
        {
            if (_plantFileManager == null)
            {
                return;
            }

            UnassignPlantFileManagerEvents();

            _plantFileManager.Dispose();
            _plantFileManager = null;
        }

        #region Multiple Project Handling

        /// <summary>
        /// Returns a new list, so callers may change it without affecting the dictionary; it is
        /// empty when no device exists.
        /// </summary>
        internal List<Guid> GetGuids()
        {
            List<Guid> guids = new List<Guid>();

            if (_dictGuidDataFlow == null || _dictGuidDataFlow.Count == 0) return guids;

            guids.AddRange(_dictGuidDataFlow.Keys);

            return guids;
        }

        /// <summary>
        /// Same copy semantics as GetGuids, but for the helpers themselves.
        /// </summary>
        internal List<DeviceDataFlowHelper> GetDataFlowHelpers()
        {
            List<DeviceDataFlowHelper> dataFlowHelper = new List<DeviceDataFlowHelper>();

            if (_dictGuidDataFlow == null || _dictGuidDataFlow.Count == 0) return dataFlowHelper;

            dataFlowHelper.AddRange(_dictGuidDataFlow.Values);

            return dataFlowHelper;
        }


        /// <summary>
        /// Creates and registers the device's helper, opens its project, copies the eight PE/PI
        /// settings back onto the device and then stores a PlantDevice snapshot in the plant file
        /// manager. Throws from the dictionary if the device guid already has a helper.
        /// </summary>
        internal void AddDevice(Device device, string fileName, AddDeviceMode addDeviceMode)
        {
            Guid guid = device.Guid;

            DeviceDataFlowHelper deviceDataFlowHelper = CreateDeviceDataFlowHelper(guid, device.Id);

            // A project name is passed on only when the device was dropped from the device
            // selector; any other sender gets null.
            string projectName = device.DragAndDropSender == DragAndDropSender.DeviceSelector ?  device.ProjectName : null;

            // A null or empty file name opens the default project; otherwise the given project
            // file is opened.
            if (string.IsNullOrEmpty(fileName)) deviceDataFlowHelper.TryOpenDefaultPrj(projectName);
            else deviceDataFlowHelper.TryOpenPrjFile(fileName, projectName);

            // The PE/PI values are read from the helper after the open call, overwriting whatever
            // the device carried before.
            string propertyValue;
            deviceDataFlowHelper.GetPEEnabled(out propertyValue);
            device.PEEnabled = propertyValue;

            deviceDataFlowHelper.GetPEBaseAddress(out propertyValue);
            device.PEBaseAddress = propertyValue;

            deviceDataFlowHelper.GetPELowAddress(out propertyValue);
            device.PELowAddress = propertyValue;

            deviceDataFlowHelper.GetPEHighAddress(out propertyValue);
            device.PEHighAddress = propertyValue;

            deviceDataFlowHelper.GetPIEnabled(out propertyValue);
            device.PIEnabled = propertyValue;

            deviceDataFlowHelper.GetPIBaseAddress(out propertyValue);
            device.PIBaseAddress = propertyValue;

            deviceDataFlowHelper.GetPILowAddress(out propertyValue);
            device.PILowAddress = propertyValue;

            deviceDataFlowHelper.GetPIHighAddress(out propertyValue);
            device.PIHighAddress = propertyValue;

            // The PlantDevice is built after all the copying, so the plant file gets the values
            // just read from the helper.
            _plantFileManager.AddDevice(new PlantDevice(device));
        }

        /// <summary>
        /// Expects a helper for the guid; GetDeviceDataFlowHelper returns null for an unknown one.
        /// </summary>
        internal void SetProjectName(Guid guid, string projectName)
        {
            GetDeviceDataFlowHelper(guid).SetProjectName(projectName);
        }

        /// <summary>
        /// Same PE/PI copying as AddDevice, for a device whose helper already exists, followed by
        /// an update rather than an add in the plant file manager.
        /// </summary>
        internal void UpdateDevice(Device device)
        {
            DeviceDataFlowHelper deviceDataFlowHelper = GetDeviceDataFlowHelper(device.Guid);

            string propertyValue;
            deviceDataFlowHelper.GetPEEnabled(out propertyValue);
            device.PEEnabled = propertyValue;

            deviceDataFlowHelper.GetPEBaseAddress(out propertyValue);
            device.PEBaseAddress = propertyValue;

            deviceDataFlowHelper.GetPELowAddress(out propertyValue);
            device.PELowAddress = propertyValue;

            deviceDataFlowHelper.GetPEHighAddress(out propertyValue);
            device.PEHighAddress = propertyValue;

            deviceDataFlowHelper.GetPIEnabled(out propertyValue);
            device.PIEnabled = propertyValue;

            deviceDataFlowHelper.GetPIBaseAddress(out propertyValue);
            device.PIBaseAddress = propertyValue;

            deviceDataFlowHelper.GetPILowAddress(out propertyValue);
            device.PILowAddress = propertyValue;

            deviceDataFlowHelper.GetPIHighAddress(out propertyValue);
            device.PIHighAddress = propertyValue;

            _plantFileManager.UpdateDevice(new PlantDevice(device));
        }

        #endregion

        #region Activation Methods

        /// <summary>
        /// Looks up device attributes by device id, gives the helper the shared working folder and
        /// its guid, and hooks its events; Dictionary.Add throws ArgumentException if the guid is
        /// already present.
        /// </summary>
        internal DeviceDataFlowHelper CreateDeviceDataFlowHelper(Guid guid, string deviceId)
        {
            DeviceDataFlowHelper deviceDataFlowHelper = new DeviceDataFlowHelper(_multiProjectDataFlowFolder, guid, AppAttributes.GetDeviceAttribute(deviceId));

            _dictGuidDataFlow.Add(guid, deviceDataFlowHelper);

            AssignDeviceDataFlowHelperEvents(deviceDataFlowHelper);
            
            return deviceDataFlowHelper;
        }

        /// <summary>
        /// Passes a null project name, so no name from a drag source is applied.
        /// </summary>
        internal void OpenDefaultProject(DeviceDataFlowHelper dataFlowHelper)
        {
            dataFlowHelper.TryOpenDefaultPrj(null);
        }

        private void AssignDeviceDataFlowHelperEvents(DeviceDataFlowHelper dataFlowHelper)
        {
            if (dataFlowHelper == null) return;

            dataFlowHelper.ProjectFileNameChanged += dataFlowHelper_ProjectFileNameChanged;
            dataFlowHelper.ProjectFileStatusChanged += dataFlowHelper_ProjectFileStatusChanged;

            dataFlowHelper.ProjectXmlModified += dataFlowHelper_ProjectXmlModified;
            dataFlowHelper.ProjectNameModified += dataFlowHelper_ProjectNameModified;
        }

        /// <summary>
        /// Called from DisposeDevice before the helper is disposed, so a disposed helper holds no
        /// handlers of this instance.
        /// </summary>
        private void UnassignDeviceDataFlowHelperEvents(DeviceDataFlowHelper dataFlowHelper)
        {
            if (dataFlowHelper == null) return;

            dataFlowHelper.ProjectFileNameChanged -= dataFlowHelper_ProjectFileNameChanged;
            dataFlowHelper.ProjectFileStatusChanged -= dataFlowHelper_ProjectFileStatusChanged;

            dataFlowHelper.ProjectXmlModified -= dataFlowHelper_ProjectXmlModified;
            dataFlowHelper.ProjectNameModified -= dataFlowHelper_ProjectNameModified;
        }

        /// <summary>
        /// Name and XML changes are forwarded for any device, active or not.
        /// </summary>
        void dataFlowHelper_ProjectNameModified(Guid guid, string projectName)
        {
            if (ProjectNameModified == null) return;
            
            ProjectNameModified(guid, projectName);
        }

        void dataFlowHelper_ProjectXmlModified(Guid guid, XmlDocument project)
        {
            if (ProjectXmlModified == null) return;

            ProjectXmlModified(guid, project);
        }

        void dataFlowHelper_ProjectFileStatusChanged(ProjectStatus projectStatus, Guid guid)
        {
            RaiseProjectFileStatusChangedWithChecks(projectStatus, guid);
        }

        private void dataFlowHelper_ProjectFileNameChanged(string fileName, Guid guid)
        {
            RaiseProjectFileNameChangedWithChecks(fileName, guid);
        }

        /// <summary>
        /// Drops the event when it comes from a device other than the current one, so listeners see
        /// file name changes only for the active project.
        /// </summary>
        private void RaiseProjectFileNameChangedWithChecks(string fileName, Guid guid)
        {
            if (!IsGuidActive(guid)) return;

            if(ProjectFileNameChanged != null)
                ProjectFileNameChanged(fileName, guid);
        }

        /// <summary>
        /// Same filter as for file names: status changes of inactive devices are not passed on.
        /// </summary>
        private void RaiseProjectFileStatusChangedWithChecks(ProjectStatus projectStatus, Guid guid)
        {
            if(!IsGuidActive(guid)) return;

            if(ProjectFileStatusChanged != null)
                ProjectFileStatusChanged(projectStatus, guid);
        }

        /// <summary>
        /// While _currentGuid is Guid.Empty, this is true only for an empty guid.
        /// </summary>
        private bool IsGuidActive(Guid guid)
        {
            return _currentGuid.Equals(guid);
        }

        /// <summary>
        /// Checks only that a guid is set, not that it has a helper; the methods below index the
        /// dictionary directly and so need the current guid to be a key.
        /// </summary>
        internal bool IsAProjectOpened()
        {
            return !_currentGuid.Equals(Guid.Empty);
        }

        /// <summary>
        /// The guid is stored even when no helper exists for it; CurrentDeviceDataFlowHelper is
        /// then null.
        /// </summary>
        internal void SetCurrentGuid(Guid guid)
        {
            _currentGuid = guid;
            SetCurrentDataFlowHelper();
        }

        internal void ResetCurrentGuid()
        {
            _currentGuid = Guid.Empty;
            SetCurrentDataFlowHelper();
        }

        /// <summary>
        /// For example, after RemoveDevice of the active device, ResetCurrentGuid lands here with
        /// Guid.Empty and sets the current helper to null.
        /// </summary>
        private void SetCurrentDataFlowHelper()
        {
            if (!IsAProjectOpened() || !_dictGuidDataFlow.ContainsKey(_currentGuid))
            {
                CurrentDeviceDataFlowHelper = null;
                return;
            }

            CurrentDeviceDataFlowHelper = _dictGuidDataFlow[_currentGuid];
        }

        internal Guid GetCurrentGuid()
        {
            return _currentGuid;
        }

        /// <summary>
        /// Returns null when no project is active.
        /// </summary>
        internal TxtResourceManager GetResourceManager()
        {
            if (!IsAProjectOpened())
                return null;

            return _dictGuidDataFlow[_currentGuid].GetResourceManager();
        }

        #endregion

        #region Device Language and Time Zone

        /// <summary>
        /// The language and time zone getters return null without an active project, and the setter
        /// then does nothing.
        /// </summary>
        internal string GetDeviceLanguage()
        {
            if (!IsAProjectOpened())
                return null;

            return _dictGuidDataFlow[_currentGuid].GetDeviceLanguage();
        }

        internal void SetDeviceLanguage(string deviceLanguage)
        {
            if (!IsAProjectOpened())
                return;

            _dictGuidDataFlow[_currentGuid].SetDeviceLanguage(deviceLanguage);
        }
        
        internal string GetTimeZone()
        {
            if (!IsAProjectOpened())
                return null;

            return _dictGuidDataFlow[_currentGuid].GetTimeZone();
        }

        #endregion


        #region Modified Attribute

        internal void SetModifiedProjectStatus()
        {
            if (!IsAProjectOpened())
                return;

            _dictGuidDataFlow[_currentGuid].SetModifiedProjectStatus();
        }

        internal void ResetModifiedProjectStatus()
        {
            if (!IsAProjectOpened())
                return;

            _dictGuidDataFlow[_currentGuid].ResetModifiedProjectStatus();
        }

        /// <summary>
        /// IsModified and IsSaved both return false when no project is active, so these alone do
        /// not tell "not saved" apart from "no project".
        /// </summary>
        internal bool IsModified()
        {
            if (!IsAProjectOpened())
                return false;

            return _dictGuidDataFlow[_currentGuid].IsModified();
        }

        internal bool IsSaved()
        {
            if (!IsAProjectOpened())
                return false;

            return _dictGuidDataFlow[_currentGuid].IsSaved();
        }

        #endregion

        #region Folder handling

        internal void SaveExtraToExchangeFolder(BTFileInfo finfo)
        {
            if (!IsAProjectOpened())
                return;

            _dictGuidDataFlow[_currentGuid].SaveExtraToExchangeFolder(finfo);
        }

        internal bool Open(DeviceDataFlowHelper.OpenProjectModes openModes, out string fileName)
        {
            fileName = null;

            if (!IsAProjectOpened())
                return false;

            return true;
        }

        internal void CreateProjectExtraInExchange()
        {
            if (!IsAProjectOpened())
                return;

            _dictGuidDataFlow[_currentGuid].CreateProjectExtraInExchange();
        }

        #endregion

        #region File Name Handling

        internal void ResetFileName()
        {
            if (!IsAProjectOpened())
                return;

            _dictGuidDataFlow[_currentGuid].ResetFileName();
        }

        #endregion

        #region ProjectStatus Handling

        internal void SetNotSavedProjectStatus()
        {
            if (!IsAProjectOpened())
                return;

            _dictGuidDataFlow[_currentGuid].SetNotSavedProjectStatus();
        }

        internal void SetSavedProjectStatus()
        {
            if (!IsAProjectOpened())
                return;

            _dictGuidDataFlow[_currentGuid].SetSavedProjectStatus();
        }

        internal void SetFileName(string filename)
        {
            if (!IsAProjectOpened())
                return;

            _dictGuidDataFlow[_currentGuid].SetFileName(filename);
        }

        #endregion


        internal void Dispose()
        {
            BTUtil.SafeDeleteDirectory(_multiProjectDataFlowFolder);

            DisposeFileManager();
        }

        internal List<BTFileInfo> GetBTFileInfoListForDownload()
        {
            return IsAProjectOpened() ? _dictGuidDataFlow[_currentGuid].GetBTFileInfoListForDownload() : null;
        }

        /// <summary>
        /// The out values are set to false first because C# requires them assigned before the early
        /// return; with an active project they come from the current helper's Save.
        /// </summary>
        internal void Save(Control sender, bool isSaveAs, out bool dialogResponseIsCancel, out bool dialogResponseIsNo)
        {
            dialogResponseIsCancel = false;
            dialogResponseIsNo = false;

            if (!IsAProjectOpened())
                return;

            _dictGuidDataFlow[_currentGuid].Save(sender, isSaveAs, out dialogResponseIsCancel, out dialogResponseIsNo);
        }

        /// <summary>
        /// Builds one item per device helper, active or not, in dictionary enumeration order.
        /// </summary>
        internal List<ValidationItem> GetValidationItems()
        {
            List<ValidationItem> items = new List<ValidationItem>();
            foreach (DeviceDataFlowHelper dataFlowHelper in _dictGuidDataFlow.Values)
            {
                items.Add(new ValidationItem
                              {
                                  DeviceType = dataFlowHelper.GetDeviceType(),
                                  XmlToValidate = dataFlowHelper.GetProjectXml(),
                                  Guid = dataFlowHelper.GetGuid()
                              });
            }

            return items;
        }

        internal XmlDocument GetPlantXml()
        {
            return _plantFileManager.GetPlantXml();
        }



        /// <summary>
        /// The device leaves the plant file manager first, then its helper is unhooked, disposed
        /// and removed, and last the current guid is cleared if it pointed at this device, so no
        /// current-project call indexes a missing key.
        /// </summary>
        internal void RemoveDevice(Guid guid)
        {
            _plantFileManager.RemoveDevice(guid);

            DisposeDevice(guid, true);

            if (IsGuidActive(guid))
                ResetCurrentGuid();
        }

        /// <summary>
        /// removeFromDictionary is false when the caller is enumerating the dictionary, since
        /// removing inside a foreach over it would throw InvalidOperationException.
        /// </summary>
        private void DisposeDevice(Guid guid, bool removeFromDictionary)
        {
            if(!ExistsDevice(guid)) return;

            DeviceDataFlowHelper deviceDataFlowHelper = GetDeviceDataFlowHelper(guid);

            UnassignDeviceDataFlowHelperEvents(deviceDataFlowHelper);

            deviceDataFlowHelper.Dispose();

            if(removeFromDictionary)
                _dictGuidDataFlow.Remove(guid);
        }

        internal bool IsPlantModified()
        {
            return _plantFileManager.IsModified();
        }

        /// <summary>
        /// The whole helper dictionary goes to the plant file manager along with the dialog
        /// options, and the result and dialog answers come back from it unchanged.
        /// </summary>
        internal bool SavePlant(string projectName, Control sender, bool isConfirmAsked, bool isSaveAs, out bool dialogResponseIsCancel, out bool dialogResponseIsNo)
        {
            return _plantFileManager.SavePlant(projectName, sender, isConfirmAsked, isSaveAs, out dialogResponseIsCancel, out dialogResponseIsNo, _dictGuidDataFlow);
        }

        /// <summary>
        /// Lets the plant file manager unpack the plant into a fresh temp folder, then replaces all
        /// device helpers with new ones filled from that folder; the temp folder is deleted in
        /// finally on every exit, including returns of false and exceptions.
        /// </summary>
        internal bool OpenPlant(string projectName, Control sender, out bool dialogResponseIsCancel, out bool dialogResponseIsNo)
        {
            string tmpFolder = AppFolderManager.CreateMyTempFolderName();
            try
            {
                BTUtil.CreateFolder(tmpFolder);

                List<PlantDevice> devices;

                // If the plant file manager reports failure, the method returns before anything is
                // cleared, so the current devices stay as they were.
                if (!_plantFileManager.OpenPlant(projectName, sender, tmpFolder, out dialogResponseIsCancel, out dialogResponseIsNo, out devices))
                    return false;

                // The previous plant's helpers are disposed before the working folder is wiped and
                // new helpers are created in it.
                ClearGuidDictionary();

                _plantFileManager.SetDevices(devices);

                CreatePlantDataFolder();

                foreach (PlantDevice device in devices)
                {
                    DeviceDataFlowHelper ddfh = CreateDeviceDataFlowHelper(device.Guid, device.DeviceId);

                    // Each device's extras are expected under a subfolder named by its guid in the
                    // default ToString format, e.g. "3f2504e0-4f89-11d3-9a0c-0305e82c3301".
                    string folder = Path.Combine(tmpFolder, device.Guid.ToString());

                    // Stops at the first device whose folders cannot be filled; helpers already
                    // made for earlier devices stay in the dictionary.
                    if (!ddfh.FillFoldersFromProjectExtras(folder))
                    {
                        return false;
                    }
                }

                return true;
            }
            finally
            {
                BTUtil.SafeDeleteDirectory(tmpFolder);
            }
        }

        /// <summary>
        /// Disposes each helper without removing it inside the loop, then clears the dictionary in
        /// one step afterwards.
        /// </summary>
        private void ClearGuidDictionary()
        {
            foreach (KeyValuePair<Guid, DeviceDataFlowHelper> kvp in _dictGuidDataFlow)
            {
                DisposeDevice(kvp.Key, false);
            }
            _dictGuidDataFlow.Clear();
        }

        /// <summary>
        /// Disposes all helpers and clears the current guid first, then starts a new plant and
        /// wipes the working folder.
        /// </summary>
        internal void NewPlant()
        {
            ClearEnvironment(true);

            _plantFileManager.NewPlant();

            CreatePlantDataFolder();
        }

        internal List<PlantDevice> GetDevices()
        {
            return _plantFileManager.GetDevices();
        }

        /// <summary>
        /// With false, the helpers stay registered and only the active project is cleared.
        /// </summary>
        internal void ClearEnvironment(bool clearDevicesDictionary)
        {
            if (clearDevicesDictionary)
                ClearGuidDictionary();

            ResetCurrentGuid();
        }

        /// <summary>
        /// The dialog answers from Export are not used, and an unknown guid does nothing.
        /// </summary>
        internal void Export(Control parent, Guid guid, bool isConfirmAsked, bool isSaveAs)
        {
            DeviceDataFlowHelper deviceDataFlowHelper = GetDeviceDataFlowHelper(guid);

            if (deviceDataFlowHelper == null) return;

            bool dialogResponseIsCancel, dialogResponseIsNo;

            deviceDataFlowHelper.Export(parent, isConfirmAsked, isSaveAs, out dialogResponseIsCancel, out dialogResponseIsNo);
        }

        internal void Import(Control parent, Guid guid)
        {
            DeviceDataFlowHelper deviceDataFlowHelper = GetDeviceDataFlowHelper(guid);

            if (deviceDataFlowHelper == null) return;

            deviceDataFlowHelper.Import(parent);
        }

        /// <summary>
        /// With an active project, its file name and status are refreshed; otherwise the plant
        /// file's are.
        /// </summary>
        internal void UpdateFileNameAndStatus()
        {
            if (IsAProjectOpened())
            {
                GetDeviceDataFlowHelper(_currentGuid).UpdateFileNameAndStatus();
            }
            else
            {
                _plantFileManager.UpdateFileNameAndStatus();
            }
        }

        /// <summary>
        /// Collects names of projects whose validity is explicitly false; a null validity counts as
        /// unknown and is skipped, and a name is added only when GetProjectName reports success.
        /// </summary>
        internal List<string> GetProjectNameWithErrors()
        {
            List<string> rVal = new List<string>();

            GetDataFlowHelpers().ForEach(dfh =>
                                             {
                                                 bool? validity = dfh.GetProjectValidity();
                                                 if (validity.HasValue && !validity.Value)
                                                 {
                                                     string projectName;
                                                     if(dfh.GetProjectName(out projectName))
                                                        rVal.Add(projectName);
                                                 }
                                             }
                );

            return rVal;
        }

        /// <summary>
        /// Runs the file name reset on the plant file manager and on every device helper, active or
        /// not.
        /// </summary>
        internal void ChangeLanguage()
        {
            _plantFileManager.ResetFileNameWithChecks();

            foreach (KeyValuePair<Guid, DeviceDataFlowHelper> dh in _dictGuidDataFlow)
            {
                dh.Value.ResetFileNameWithChecks();
            }
        }
    }

    /// <summary>
    /// Flat copy of a device's settings, all strings apart from the guid, used as the record the
    /// plant file manager stores.
    /// </summary>
    internal class PlantDevice
    {
        /// <summary>
        /// Copies the values at the time of the call; later changes to the Device do not reach this
        /// object.
        /// </summary>
        internal PlantDevice(Device device)
        {
            Guid = device.Guid;
            DeviceId = device.Id;
            DeviceType = device.DeviceType;
            ProjectName = device.ProjectName;
            MacAddress = device.MacAddress;
            PasswordOpen = device.PasswordOpen;
            ServicePack = device.ServicePack;
            IPAddress = device.IPAddress;
            PEEnabled = device.PEEnabled;
            PEBaseAddress = device.PEBaseAddress;
            PELowAddress = device.PELowAddress;
            PEHighAddress = device.PEHighAddress;
            PIEnabled = device.PIEnabled;
            PIBaseAddress = device.PIBaseAddress;
            PILowAddress = device.PILowAddress;
            PIHighAddress = device.PIHighAddress;
        }

        /// <summary>
        /// An empty device with Guid.Empty and every string field null.
        /// </summary>
        internal PlantDevice()
        {
            Guid = Guid.Empty;
            DeviceId = null;
            DeviceType = null;
            ProjectName = null;
            MacAddress = null;
            PasswordOpen = null;
            ServicePack = null;
            IPAddress = null;
            PEEnabled = null;
            PEBaseAddress = null;
            PELowAddress = null;
            PEHighAddress = null;
            PIEnabled = null;
            PIBaseAddress = null;
            PILowAddress = null;
            PIHighAddress = null;
        }

        internal Guid Guid { get; set; }

        internal string DeviceId { get; set; }

        internal string DeviceType { get; set; }

        internal string ProjectName { get; set; }

        internal string MacAddress { get; set; }

        internal string PasswordOpen { get; set; }

        internal string ServicePack { get; set; }

        internal string IPAddress { get; set; }

        internal string PEEnabled { get; set; }

        internal string PEBaseAddress { get; set; }

        internal string PELowAddress { get; set; }

        internal string PEHighAddress { get; set; }

        internal string PIEnabled { get; set; }

        internal string PIBaseAddress { get; set; }

        internal string PILowAddress { get; set; }

        internal string PIHighAddress { get; set; }

        /// <summary>
        /// Two devices are equal when their guids match, whatever their other fields hold.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (!(obj is PlantDevice)) return false;

            PlantDevice pd = obj as PlantDevice;

            return pd.Guid.Equals(Guid);
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        /// <summary>
        /// CopyAll takes the guid too and so changes the identity Equals uses; CopyAllButGuid keeps
        /// the identity and takes every other field.
        /// </summary>
        internal void CopyAll(PlantDevice plantDevice)
        {
            Guid = plantDevice.Guid;
            CopyAllButGuid(plantDevice);
        }

        internal void CopyAllButGuid(PlantDevice plantDevice)
        {
            DeviceId = plantDevice.DeviceId;
            DeviceType = plantDevice.DeviceType;
            ProjectName = plantDevice.ProjectName;
            MacAddress = plantDevice.MacAddress;
            PasswordOpen = plantDevice.PasswordOpen;
            ServicePack = plantDevice.ServicePack;
            IPAddress = plantDevice.IPAddress;
            PEEnabled = plantDevice.PEEnabled;
            PEBaseAddress = plantDevice.PEBaseAddress;
            PELowAddress = plantDevice.PELowAddress;
            PEHighAddress = plantDevice.PEHighAddress;
            PIEnabled = plantDevice.PIEnabled;
            PIBaseAddress = plantDevice.PIBaseAddress;
            PILowAddress = plantDevice.PILowAddress;
            PIHighAddress = plantDevice.PIHighAddress;
        }
    }
}
