/*
 * Drives the whole application. Init loads the language and the device attributes, then builds the
 * modules: the SVM, the optional validity manager, the SDC panel and the plant modules, and last
 * the GUIMaster that receives them. It then picks a protocol manager from the device's protocol
 * and makes the first current device, and Run opens a new project and enters the message loop.
 * Each GUIMaster menu event lands in a handler here, which works on the current device's helper
 * held by the shared PlantDataFlowHelper and pushes results back to the panels. Results raised on
 * other threads are re-posted to the UI thread first. Closing disposes the modules and releases
 * the shared data flow.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using calravia.GUIMaster;
using CalraVia.BTValidityManagerWpf;
using CalraVia.Core.FileManagement;
using CalraVia.Core.ParametersManagement;
using CalraVia.Core.Resources;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUI.DeviceSelector;
using CalraVia.GUI.PlantManager;
using CalraVia.GUI.PlantManager.Model;
using CalraVia.GUI.UPNPSearcher;
using CalraVia.GUIDirector.BabelFishDataImport;
using CalraVia.GUIDirector.DataFlow;
using CalraVia.GUIDirector.Factories;
using CalraVia.GUIDirector.Localization;
using CalraVia.GUIDirector.Protocol;
using CalraVia.GUIDirector.Protocol.ProtocolManagers;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIMasterCommon;
using CalraVia.Protocol.ProtocolManager.Model;
using CalraVia.SDC;
using CalraVia.SdcComponent;
using CalraVia.SdcComponent.Interfaces;

namespace CalraVia.GUIDirector.Managers
{
    /// <summary>
    /// The program's brain: reads the application parameters, creates the modules through the factories,
    /// picks the protocol manager of the device, wires every GUIMaster event to its handler and runs the main form.
    /// </summary>
    internal class GUIDirector
    {
        #region Fields

        /// <summary>
        /// Created last in CreateModules, so data-flow lambdas and handlers that can run before
        /// then test it for null.
        /// </summary>
        private calravia.GUIMaster.GUIMaster _guiMaster;
        /// <summary>
        /// Null unless AppAttributes.VisualMode is Sdc.
        /// </summary>
        private SDCManager _sdc;
        private CalraVia.SVM.SVM _svm;
        /// <summary>
        /// Null unless AppAttributes.ValidityManagerPresent is set.
        /// </summary>
        private ValidityManager _validityManager;
        /// <summary>
        /// Chosen in CreateProtocolManager from the device's protocol; disposed and replaced when
        /// the device changes.
        /// </summary>
        private IProtocolManager _protocolManager;
        private PlantDataFlowHelper _dataFlow;
        /// <summary>
        /// Attributes of the device type in use; most handlers read them, and ChangeDevice replaces
        /// them.
        /// </summary>
        private DeviceAttributes _deviceAttributes;
        /// <summary>
        /// This field, _plantManager and _deviceSelector stay null unless the plant manager bar is
        /// active and a plant manager xml is named.
        /// </summary>
        private UPNPSearcherManager _upnpSearcher;
        private PlantManagerManager _plantManager;
        private DeviceSelectorManager _deviceSelector;
        /// <summary>
        /// Folder of this assembly; the SVM factory and the plant manager xml path are given it.
        /// </summary>
        private string _basePath;

        #endregion

        #region Init

        /// <summary>
        /// Steps of the start after the application parameters are extracted and the ini file exists.
        /// </summary>
        internal void Init()
        {
            _basePath = Path.GetDirectoryName(typeof(GUIDirector).Assembly.Location);
            GenericUtilities.InitApplication();
            // The language table is loaded before any module exists, because CreateModules hands
            // this resource manager to each module.
            Localize.ApplicationResourceManager = LanguageManager.InitLanguage("GUIDirector.Resources", "GUIDirector.strings." + AppAttributes.Language, AppAttributes.Language);

            // The attributes must be known before CreateModules, which reads their SVM and SDC xml
            // names.
            _deviceAttributes = AppAttributes.GetDeviceAttribute(FirstDeviceId);
            _dataFlow = PlantDataFlowHelper.GetInstance();
            // These events are wired while _guiMaster is still null, which is why their lambdas
            // check it.
            AssignDataFlowEvents();

            // Order matters: modules first, then the protocol manager, whose CreateMultiDeviceInfo
            // prepares AppHelper.Mdev for device operations, then the current device.
            CreateModules();
            CreateProtocolManager();
            CreateCurrentDevice(FirstDeviceId);
        }

        /// <summary>
        /// The device the start configures: the first of appParams/devices (change device goes on to the next).
        /// </summary>
        private static string FirstDeviceId
        {
            // Takes the id attribute of each child of appParams/devices and uses the first.
            get { return GenericUtilities.PropertyParser.GetNodeChildrenAttributeValueList("appParams/devices", "id")[0]; }
        }

        private void CreateModules()
        {
            TxtResourceManager rm = Localize.ApplicationResourceManager;
            string lang = AppAttributes.Language;

            // The validity manager gets the logs folder, the log level and an empty dictionary;
            // its double-clicks are forwarded to the SDC panel.
            if (AppAttributes.ValidityManagerPresent)
            {
                _validityManager = (ValidityManager)new ValidityManagerFactory().GetModule(rm, lang, AppFolderManager.GetFolder(FolderTypes.Logs), LogManager.GetLogLevel(), GenericUtilities.ThemeParser, new Dictionary<int, string>());
                _validityManager.VMValidityItemDoubleClick += validityManager_VMValidityItemDoubleClick;
            }

            // The SVM is always created, from _basePath and the device's SVM xml name; its results
            // and errors come back through events.
            _svm = (CalraVia.SVM.SVM)new SVMFactory().GetModule(_basePath, _deviceAttributes.SvmXmlFileName, rm, lang);
            _svm.ValidatyItemReady += svm_ValidatyItemReady;
            _svm.ErrorCollected += module_ErrorCollected;

            if (AppAttributes.VisualMode == GuiMasterVisualMode.Sdc)
            {
                // The device's own SDC xml name is used when set; when it is null the
                // application-wide name is used.
                _sdc = (SDCManager)new SDCFactory().GetModule(GenericUtilities.ThemeParser, AppAttributes.Brand, AppAttributes.SoftwareFriendlyName, _basePath, AppFolderManager.GetFolder(FolderTypes.TemporaryFolder), _deviceAttributes.SdcXmlFileName ?? AppAttributes.SdcXmlFileName, rm, lang, false, LogManager.GetLogLevel(), LogManager.MyLogger);
                _sdc.InitComponents();
                _sdc.ProjectModified += sdc_ProjectModified;
                _sdc.GetDataForControlEvent += sdc_GetDataForControlEvent;
                _sdc.ErrorCollected += module_ErrorCollected;
            }

            // Bitwise test: the plant modules are built only when PPManagerBar is among
            // ActiveMenuItems and a plant manager xml name is set; the searcher and the selector
            // share that xml path.
            if ((AppAttributes.ActiveMenuItems & MenuItems.PPManagerBar) == MenuItems.PPManagerBar && AppAttributes.PlantManagerXmlFileName != null)
            {
                string plantManagerXml = Path.Combine(_basePath, AppAttributes.PlantManagerXmlFileName);
                _upnpSearcher = new UPNPSearcherManager(plantManagerXml);
                _plantManager = new PlantManagerManager();
                _deviceSelector = new DeviceSelectorManager(plantManagerXml);
                _plantManager.DeviceDropped += plantManager_DeviceDropped;
                // _guiMaster is still null here, but the lambda reads it only when the event
                // fires, after the GUIMaster below has been assigned.
                _plantManager.DeviceSelectionChanged += mode => _guiMaster.EnablePlantMenu(mode);
            }

            // Built last because it receives the other modules, any of which (_sdc,
            // _validityManager, the plant modules) may be null.
            _guiMaster = (calravia.GUIMaster.GUIMaster)new GUIMasterFactory().GetModule(GenericUtilities.ThemeParser, GenericUtilities.GetAppAttributes(), false, AppAttributes.ValidityManagerPresent, AppAttributes.ActiveMenuItems, _sdc, _validityManager, AppAttributes.VisualMode, AppAttributes.ImagePath, _upnpSearcher, _plantManager, _deviceSelector);
            AssignGuiMasterEvents();
        }

        private void CreateProtocolManager()
        {
            // Each protocol gets its own manager; PELSARIO takes the MD variant only in the
            // matricial digital context.
            switch (_deviceAttributes.Protocol)
            {
                case ManagedProtocolProvider.MODBUS:
                    _protocolManager = new ModbusManager(_deviceAttributes, AppAttributes.TimeZone);
                    break;
                case ManagedProtocolProvider.BTESU:
                    _protocolManager = new BTEsuManager(_deviceAttributes, AppAttributes.TimeZone);
                    break;
                case ManagedProtocolProvider.PELSARIO:
                    _protocolManager = AppAttributes.AppContext == GUIDirectorConstants.MatricialDigitalContext
                        ? new PelsarioManagerMD(_deviceAttributes, AppAttributes.TimeZone)
                        : new PelsarioManager(_deviceAttributes, AppAttributes.TimeZone);
                    break;
            }

            // Registered before CreateMultiDeviceInfo, whose device list RunDeviceOperation later
            // reads through AppHelper.Mdev.
            _protocolManager.ParametersUpdated += protocolManager_ParametersUpdated;
            _protocolManager.CreateMultiDeviceInfo();
        }

        internal void Run()
        {
            // A new project is made and shown before the form appears, so the first screen already
            // holds a project.
            guiMaster_NewProjectRequested(this, null);
            _guiMaster.Show();
            _guiMaster.SetSDCVisible();
            // Blocks in the message loop of the GUIMaster form until that form closes.
            Application.Run(_guiMaster.GetGuiMasterForm());
        }

        #endregion

        #region Wiring

        private void AssignGuiMasterEvents()
        {
            // Each GUIMaster request event is mapped to the handler of matching name below.
            _guiMaster.ErrorCollected += module_ErrorCollected;
            _guiMaster.GUIClosed += guiMaster_GUIClosed;
            _guiMaster.GUILanguageChanged += guiMaster_GUILanguageChanged;
            _guiMaster.ConfirmLanguageChangedRequested += guiMaster_ConfirmLanguageChangedRequested;
            _guiMaster.NewProjectRequested += guiMaster_NewProjectRequested;
            _guiMaster.OpenProjectRequested += guiMaster_OpenProjectRequested;
            _guiMaster.SaveProjectRequested += guiMaster_SaveProjectRequested;
            _guiMaster.AppInfoRequested += guiMaster_AppInfoRequested;
            _guiMaster.UploadRequested += guiMaster_UploadRequested;
            _guiMaster.DownloadRequested += guiMaster_DownloadRequested;
            _guiMaster.UpdateFirmwareRequested += guiMaster_UpdateFirmwareRequested;
            _guiMaster.DeviceInfoRequested += guiMaster_DeviceInfoRequested;
            _guiMaster.ImportRequested += guiMaster_ImportRequested;
            _guiMaster.PrintToFileRequested += guiMaster_PrintToFileRequested;
            _guiMaster.BeginMonitoringRequested += guiMaster_BeginMonitoringRequested;
            _guiMaster.StopMonitoringRequested += guiMaster_StopMonitoringRequested;
            _guiMaster.ChangeDeviceRequested += guiMaster_ChangeDeviceRequested;
            _guiMaster.ModBasNodesVisibilityChanged += guiMaster_ModBasNodesVisibilityChanged;
            _guiMaster.CSVExportRequested += guiMaster_CSVExportRequested;
            _guiMaster.TestSelectionAndRunSelected += guiMaster_TestSelectionAndRunSelected;
            _guiMaster.ActivateLoggingRequested += guiMaster_ActivateLoggingRequested;
            _guiMaster.InitialMenuMatricialRequested += guiMaster_InitialMenuMatricialRequested;
            _guiMaster.NewPlantRequested += guiMaster_NewPlantRequested;
            _guiMaster.OpenPlantRequested += guiMaster_OpenPlantRequested;
            _guiMaster.SavePlantRequested += guiMaster_SavePlantRequested;
            _guiMaster.ConfigureDeviceRequested += guiMaster_ConfigureDeviceRequested;
            _guiMaster.AddDeviceRequested += guiMaster_AddDeviceRequested;
            _guiMaster.RemoveDeviceRequested += guiMaster_RemoveDeviceRequested;
            _guiMaster.ExportDeviceRequested += guiMaster_ExportDeviceRequested;
            _guiMaster.ImportDeviceRequested += guiMaster_ImportDeviceRequested;
        }

        private void AssignDataFlowEvents()
        {
            // Project and plant name or status changes all end in the same two GUIMaster setters;
            // the guid argument is not read.
            _dataFlow.ProjectFileNameChanged += (fileName, guid) => { if (_guiMaster != null) _guiMaster.SetFileName(fileName); };
            _dataFlow.ProjectFileStatusChanged += (status, guid) => { if (_guiMaster != null) _guiMaster.SetProjectStatus(status); };
            _dataFlow.PlantFileNameChanged += fileName => { if (_guiMaster != null) _guiMaster.SetFileName(fileName); };
            _dataFlow.PlantFileStatusChanged += status => { if (_guiMaster != null) _guiMaster.SetProjectStatus(status); };
            // A missing service pack is reported like any module error, with the device type
            // placed in the localized message.
            _dataFlow.DeviceServicePackMissing += deviceType => module_ErrorCollected(this, new CalraVia.Core.Exceptions.BTException(Localize.GetString("err.servicePackMissing", deviceType)));
        }

        private void module_ErrorCollected(object sender, Exception exception)
        {
            // Raised off the UI thread, the handler re-posts itself and returns; the posted call
            // then logs the exception and shows it.
            if (PostedToUiThread(new ErrorCollectedEventHandler(module_ErrorCollected), sender, exception))
                return;

            LogManager.LogException(exception, "[GUIDirector]");
            // Shown as a modal error box titled with the software's friendly name.
            MessageBox.Show(exception.Message, AppAttributes.SoftwareFriendlyName, MessageBoxButtons.OK, MessageBoxIcon.Error);
        }

        #endregion

        #region Project

        internal DeviceDataFlowHelper CurrentDevice
        {
            // Null when no device is current, as after a new or opened plant; the IfNone helpers
            // make one before it is used.
            get { return _dataFlow.CurrentDeviceDataFlowHelper; }
        }

        /// <summary>
        /// A new project or one opened: to the SDC panel and the validator.
        /// </summary>
        private void ShowProject()
        {
            // The same XmlDocument goes to the panel and to the validator.
            XmlDocument project = CurrentDevice.GetProjectXml();
            if (_sdc != null)
            {
                // the panel works on the project's own extras (its scenarios)
                _sdc.SetWorkingFolder(CurrentDevice.WorkingFolder);
                _sdc.SetProjectXml(project, SetProjectXmlAction.New);
            }
            // Validation runs whether or not the SDC panel exists; its result comes back through
            // svm_ValidatyItemReady.
            _svm.Validate(project);
        }

        /// <summary>
        /// A project of the device of appParams/devices with that id becomes the current one.
        /// </summary>
        private void CreateCurrentDevice(string id)
        {
            // Each current device gets a fresh guid; its helper is registered under that guid
            // before it becomes current.
            Guid guid = Guid.NewGuid();
            _dataFlow.CreateDeviceDataFlowHelper(guid, id);
            _dataFlow.SetCurrentGuid(guid);
        }

        /// <summary>
        /// After a new or opened plant, or its last device removed, no device is current: a project of the device type
        /// becomes the current one.
        /// </summary>
        private void CreateCurrentDeviceIfNone()
        {
            if (CurrentDevice == null)
                CreateCurrentDevice(_deviceAttributes.DeviceType.DeviceTypeId.ToString());
        }

        /// <summary>
        /// A project job with no current device works on a new project, as after New project.
        /// </summary>
        private void NewProjectIfNone()
        {
            if (CurrentDevice == null)
                guiMaster_NewProjectRequested(this, null);
        }

        internal void guiMaster_NewProjectRequested(object sender, object param)
        {
            // Makes sure a current device exists, loads its default project, then shows it.
            CreateCurrentDeviceIfNone();
            CurrentDevice.TryOpenDefaultPrj(null);
            ShowProject();
        }

        internal void guiMaster_OpenProjectRequested(object sender, object param)
        {
            // A path passed in param opens directly; otherwise the user picks a file, and
            // cancelling leaves everything unchanged.
            string fileName = param as string;
            if (fileName == null)
            {
                using (OpenFileDialog dialog = new OpenFileDialog { Filter = Localize.GetString("projectFilter") })
                {
                    if (dialog.ShowDialog() != DialogResult.OK)
                        return;
                    fileName = dialog.FileName;
                }
            }

            // Only once a file is known is a current device made, if none exists.
            NewProjectIfNone();
            try
            {
                CurrentDevice.TryOpenPrjFile(fileName, null);
            }
            catch (Exception ex)
            {
                // An open failure is reported and ShowProject is skipped, so the view keeps the
                // previous project.
                module_ErrorCollected(this, ex);
                return;
            }

            ShowProject();
        }

        internal void guiMaster_SaveProjectRequested(object sender, object param)
        {
            bool cancel, no;
            NewProjectIfNone();
            // The panel is told before and after the save; ProjectSaved is skipped when the user
            // cancelled.
            if (_sdc != null)
                _sdc.ProjectSaving();
            // Only a boxed true in param sets the flag; null or any other value counts as false.
            // The owner form is null before the GUIMaster exists.
            _dataFlow.Save(_guiMaster != null ? _guiMaster.GetGuiMasterForm() : null, param is bool && (bool)param, out cancel, out no);
            if (_sdc != null && !cancel)
                _sdc.ProjectSaved();
        }

        internal void guiMaster_AppInfoRequested(object sender, object param)
        {
            // The appInfo text is formatted with the versioned software name and the link.
            MessageBox.Show(Localize.GetString("appInfo", AppAttributes.SoftwareNameWithVersion, AppAttributes.Link), AppAttributes.SoftwareFriendlyName);
        }

        private void sdc_ProjectModified(object sender, int componentId, XmlDocument projectXml)
        {
            // A panel change with no current device makes one first, then stores the panel's xml,
            // marks it modified and revalidates it.
            CreateCurrentDeviceIfNone();
            CurrentDevice.SetProjectXmlFromPanel(projectXml);
            CurrentDevice.SetModifiedProjectStatus();
            _svm.Validate(CurrentDevice.GetProjectXml());
        }

        private void svm_ValidatyItemReady(ProjectValidity projectValidity)
        {
            // SVM results arrive on its own thread, so the handler re-posts itself to the UI
            // thread before touching any panel.
            if (PostedToUiThread(new CalraVia.SVM.ValidatyItemReadyEventHandler(svm_ValidatyItemReady), projectValidity))
                return;

            // A one-item group carries the result to the validity manager and to the panel.
            ProjectValidityGroup group = new ProjectValidityGroup { projectValidity };
            if (_validityManager != null)
                _validityManager.ProjectValidated(group);
            if (_sdc != null)
                _sdc.ProjectValidated(group);
            if (_guiMaster != null)
                _guiMaster.SetProjectValidity(!projectValidity.GetErrors().Any() && !projectValidity.GetBlocking().Any());
        }

        /// <summary>
        /// The SVM validates and monitoring reads on threads of their own: their results and errors go to the panels on
        /// the thread that made them. True when the handler has been posted there, to run again with args.
        /// </summary>
        private bool PostedToUiThread(Delegate handler, params object[] args)
        {
            // The main form is used when it exists, else the SDC control; with neither, or when
            // already on the UI thread, false tells the caller to go on inline.
            Control ui = (Control)Owner ?? (_sdc != null ? _sdc.Sdc : null);
            if (ui == null || !ui.InvokeRequired)
                return false;
            // BeginInvoke is asynchronous: this returns at once, and the handler runs later on the
            // UI thread with the same arguments.
            ui.BeginInvoke(handler, args);
            return true;
        }

        private void validityManager_VMValidityItemDoubleClick(ValidityItem item)
        {
            // Validity double-clicks go only to the SDC panel.
            if (_sdc != null)
                _sdc.ValidityItemDoubleClick(item);
        }

        internal void guiMaster_ImportRequested(object sender, object param)
        {
            NewProjectIfNone();
            // The importer is given the current project's xml and the device's project name path;
            // param is the file to import.
            BabelFishManagerMH200N manager = new BabelFishManagerMH200N(AppFolderManager.GetFolder(FolderTypes.Logs), LogManager.GetLogLevel(), AppFolderManager.GetFolder(FolderTypes.TemporaryFolder), AppAttributes.Language, CurrentDevice.GetProjectXml(), _deviceAttributes.ProjectNamePath);
            try
            {
                // When OpenProject returns false nothing changes; the finally block disposes the
                // manager either way.
                if (manager.OpenProject(param as string))
                {
                    manager.ManageDataImport();
                    // The imported project is stored back as panel xml and marked modified before
                    // it is shown.
                    CurrentDevice.SetProjectXmlFromPanel(CurrentDevice.GetProjectXml());
                    CurrentDevice.SetModifiedProjectStatus();
                    ShowProject();
                    if (_sdc != null)
                        _sdc.SetMhzFileName(param as string);
                    // The 61 system address is sent to the panel only when the import produced
                    // one.
                    if (_sdc != null && manager.SysAddress61 != null)
                        _sdc.Set61KOSysAddress(manager.SysAddress61);
                }
            }
            finally
            {
                manager.Dispose();
            }
        }

        internal void guiMaster_CSVExportRequested(object sender, object param)
        {
            // param is the target folder; when it is not a string the user's documents folder is
            // used.
            _sdc.ExportCSV(param as string ?? AppFolderManager.MyDocumentsFolder);
        }

        #endregion

        #region Device operations

        private Form Owner
        {
            // Null until the GUIMaster exists; dialogs and device operations then run without an
            // owner form.
            get { return _guiMaster != null ? _guiMaster.GetGuiMasterForm() : null; }
        }

        /// <summary>
        /// Runs one operation on the device of the project through the multi-device helper; a failure is shown to the user.
        /// </summary>
        internal bool RunDeviceOperation(OperationType operationType, List<BTFileInfo> files, List<CalraVia.Protocol.ProtocolManager.Parameters.ExtraFileRule> rules, string servicePackFullPath = null)
        {
            NewProjectIfNone();
            // The multi-configurator is reset and loaded with a single device for each operation.
            ProtocolHelperMultiConfigurator helper = ProtocolHelperMultiConfigurator.GetInstance();
            helper.ResetMultiDeviceInfo();
            // The MAC, IP and password come from the first entry of AppHelper.Mdev, so that list
            // must hold at least one device info; the guid is the current project's.
            SingleDeviceInfo template = AppHelper.Mdev.DeviceInfos.First();
            SingleDeviceInfo device = ProtocolHelperMultiConfigurator.CreateSingleDeviceInfo(_deviceAttributes, CurrentDevice.GetGuid(), template.MacAddress, template.IpAddress, template.OpenPassword, servicePackFullPath, operationType, files, rules);
            BTESUSingleDeviceInfo btesu = device as BTESUSingleDeviceInfo;
            if (btesu != null)
            {
                // a device on the USB network link answers on the host address of its subnetwork
                btesu.IpAddress = string.IsNullOrEmpty(template.IpAddress) ? btesu.SubnetworkHostAddress : template.IpAddress;
                // The template is cast as BTESU too; its FTP port is copied to the new device.
                btesu.FtpPort = ((BTESUSingleDeviceInfo)template).FtpPort;
            }
            helper.AddSingleDeviceInfo(device);
            helper.SetDefaultAllowedProtocol(AppHelper.Mdev.DefaultAllowedProtocols);
            // Kept so the handlers can read the device's results after the call, such as the
            // upload result and the device informations.
            LastDeviceInfo = device;

            bool result;
            // Upload success means every operation completed; the other calls return it through
            // out. Any operation type other than the three named runs as a firmware update.
            switch (operationType)
            {
                case OperationType.START_UPLOAD:
                    helper.UploadConfiguration(true, Owner);
                    result = device.Operations.All(o => o.OperationCorrectlyCompleted);
                    break;
                case OperationType.START_DOWNLOAD:
                    helper.DownloadConfiguration(true, Owner, out result);
                    break;
                case OperationType.START_GET_DEVICE_INFO:
                    helper.RequestDeviceInfos(true, Owner, out result);
                    break;
                default:
                    helper.UpdateFwWorkingMode(true, Owner, out result);
                    break;
            }

            // On failure the error message of the first operation not completed is shown, and
            // false is returned.
            if (!result)
                module_ErrorCollected(this, new CalraVia.Core.Exceptions.BTException(device.Operations.First(o => !o.OperationCorrectlyCompleted).ErrorMessage));
            return result;
        }

        internal SingleDeviceInfo LastDeviceInfo { get; private set; }

        internal void guiMaster_UploadRequested(object sender, object param)
        {
            ExtraFilesWithRules extras = _deviceAttributes.ExtraFilesWithRules;
            // Upload extras and rules come from the device attributes; when the upload fails
            // nothing changes.
            if (!RunDeviceOperation(OperationType.START_UPLOAD, extras.GetBTFileInfoListForUpload(), extras.GetRulesForUpload()))
                return;

            // The result is unpacked into a fresh temp folder, which the finally block deletes
            // even if loading throws.
            string tmpFolder = AppFolderManager.CreateMyTempFolderName();
            try
            {
                Directory.CreateDirectory(tmpFolder);
                ProtocolHelperMultiConfigurator.ManageUploadResult(LastDeviceInfo, tmpFolder, _deviceAttributes);
                // Each .xtz file found is saved to the exchange folder as an extra before the
                // project is loaded.
                foreach (string extra in Directory.GetFiles(tmpFolder, "*.xtz"))
                    CurrentDevice.SaveExtraToExchangeFolder(new BTFileInfo(extra, null));
                XmlDocument project = new XmlDocument();
                // The device's project.xml replaces the current project; the file name is then
                // reset and the status set to not saved.
                project.Load(Path.Combine(tmpFolder, "project.xml"));
                CurrentDevice.SetProjectXmlFromPanel(project);
                CurrentDevice.ResetFileName();
                CurrentDevice.SetNotSavedProjectStatus();
                ShowProject();
            }
            finally
            {
                CalraVia.Core.Utils.BTUtil.SafeDeleteDirectory(tmpFolder);
            }
        }

        internal void guiMaster_DownloadRequested(object sender, object param)
        {
            List<BTFileInfo> files;
            NewProjectIfNone();
            // CreateConfZip packs the current device's download files into the temp folder and
            // returns the list to send.
            BTEsuManager.CreateConfZip(CurrentDevice.GetBTFileInfoListForDownload(), _deviceAttributes, AppFolderManager.GetFolder(FolderTypes.TemporaryFolder), out files);
            RunDeviceOperation(OperationType.START_DOWNLOAD, files, _deviceAttributes.ExtraFilesWithRules.GetRulesForDownload());
        }

        internal void guiMaster_UpdateFirmwareRequested(object sender, object param)
        {
            // Modbus devices update firmware through their own protocol manager and the handler
            // stops there.
            ModbusManager modbus = _protocolManager as ModbusManager;
            if (modbus != null)
            {
                bool done;
                modbus.UpdateFirmware(modbus.GetProtocolManagerInstance(), Owner, out done, null, null);
                return;
            }
            // the plant device's service pack, else the one the user picks
            NewProjectIfNone();
            // The plant device with the current guid supplies the service pack; with no plant
            // device or an empty pack the user picks a file, and cancelling aborts.
            PlantDevice plantDevice = _dataFlow.GetDevices().FirstOrDefault(d => d.Guid == CurrentDevice.GetGuid());
            string servicePack = plantDevice != null ? plantDevice.ServicePack : null;
            if (string.IsNullOrEmpty(servicePack))
            {
                using (OpenFileDialog dialog = new OpenFileDialog { Filter = Localize.GetString("servicePackFilter") })
                {
                    if (dialog.ShowDialog() != DialogResult.OK)
                        return;
                    servicePack = dialog.FileName;
                }
            }
            // No files are sent for a firmware update; the service pack path travels inside the
            // device info.
            RunDeviceOperation(OperationType.START_FW_UPDATE, new List<BTFileInfo>(), _deviceAttributes.ExtraFilesWithRules.GetRulesForFWUpdate(), servicePack);
        }

        internal void guiMaster_DeviceInfoRequested(object sender, object param)
        {
            // Device informations are copied to the GUIMaster only when the read succeeded and the
            // GUIMaster exists.
            if (RunDeviceOperation(OperationType.START_GET_DEVICE_INFO, null, null) && _guiMaster != null)
            {
                DeviceInformations info = LastDeviceInfo.DeviceInformations;
                _guiMaster.SetDeviceInformations(new DeviceInformationBase { DeviceFriendlyName = info.DeviceFriendlyName, DwnRange = info.DwnRange, UplRange = info.UplRange, UpdRange = info.UpdRange, ProtocolInt = info.ProtocolInt });
            }
        }

        #endregion

        #region Modbus

        internal void guiMaster_PrintToFileRequested(object sender, object param)
        {
            // Printing, monitoring and logging go straight to the protocol manager of the current
            // device type.
            _protocolManager.PrintToFile();
        }

        internal void guiMaster_BeginMonitoringRequested(object sender, object param)
        {
            _protocolManager.StartMonitoring();
        }

        internal void guiMaster_StopMonitoringRequested(object sender, object param)
        {
            _protocolManager.StopMonitoring();
        }

        internal void guiMaster_ActivateLoggingRequested(object sender, object param)
        {
            // Logging is switched on only by a boxed true in param; anything else switches it off.
            _protocolManager.ActivateLogging(param is bool && (bool)param);
        }

        internal void guiMaster_ModBasNodesVisibilityChanged(object sender, List<GenericTreeItem> nodes)
        {
            // Null or empty node lists are ignored; otherwise their status is worked out and sent
            // to the panel.
            if (_sdc != null && nodes != null && nodes.Count > 0)
                _sdc.SetGuiItemsStatus(ModbusUtilities.GetTreeNodeStatus(nodes));
        }

        internal void guiMaster_TestSelectionAndRunSelected(object sender, object param)
        {
            ModbusManager modbus = _protocolManager as ModbusManager;
            // Tests exist only for Modbus; other protocols throw a BTException naming the
            // operation and the protocol.
            if (modbus == null)
                throw new CalraVia.Core.Exceptions.BTException(Localize.GetString("err.NotImplementedOperationForProtocol", "Tests", _deviceAttributes.Protocol.ToString()));
            CalraVia.Protocol.ProtocolManager.ProtocolManager protocolManager = modbus.GetProtocolManagerInstance();
            // The tests are loaded from the device description file of the current protocol
            // provider.
            _guiMaster.SelectAndExecuteTests(protocolManager, CalraVia.Protocol.ProtocolManager.Model.Tests.Tests.Load(protocolManager.CurrentProtocolProvider.DeviceDescriptionFile));
        }

        private object sdc_GetDataForControlEvent(object arg)
        {
            // The panel's data requests are answered at once by the protocol manager.
            return _protocolManager.GetDataForControl(arg);
        }

        private void protocolManager_ParametersUpdated(ParametersTree pars)
        {
            // Re-posted when raised off the UI thread; the panel then gets the new values and the
            // GUIMaster a fresh Modbus node list.
            if (PostedToUiThread(new CalraVia.Protocol.ProtocolManager.Providers.ParametersUpdatedhandler(protocolManager_ParametersUpdated), pars))
                return;

            if (_sdc != null)
                _sdc.UpdateValues(pars.GetValues());
            if (_guiMaster != null)
                _guiMaster.SetModBusNodeList(GenericUtilities.GetModbusNodeList());
        }

        #endregion

        #region Language, device, matricial, exit

        internal bool guiMaster_ConfirmLanguageChangedRequested(object param)
        {
            // When no confirmation is required the change is accepted without a prompt.
            if (!AppAttributes.ChangeLanguageRequireUserConfirmation)
                return true;
            return MessageBox.Show(Localize.GetString("confirmLanguageChange"), AppAttributes.SoftwareFriendlyName, MessageBoxButtons.YesNo) == DialogResult.Yes;
        }

        internal bool guiMaster_GUILanguageChanged(object sender, string languageCode)
        {
            // The language is stored in the attributes and the ini file, the table is reloaded,
            // and every module then gets the same new resource manager.
            AppAttributes.Language = languageCode;
            IniFileManager.SetLanguage(languageCode);
            Localize.ApplicationResourceManager = LanguageManager.InitLanguage("GUIDirector.Resources", "GUIDirector.strings." + languageCode, languageCode);
            TxtResourceManager rm = Localize.ApplicationResourceManager;
            if (_guiMaster != null)
                _guiMaster.ChangeLanguage(languageCode, rm);
            if (_sdc != null)
                _sdc.ChangeLanguage(languageCode, rm);
            if (_validityManager != null)
                _validityManager.ChangeLanguage(languageCode, rm);
            _svm.ChangeLanguage(languageCode, rm);
            _dataFlow.ChangeLanguage();
            // Only the ChangeDevice action also sends the language to the device data.
            if (AppAttributes.ChangeLanguageAction == OnChangeLanguageAction.ChangeDevice)
                _dataFlow.SetDeviceLanguage(languageCode);
            // The change is always reported as handled.
            return true;
        }

        /// <summary>
        /// The next device of appParams/devices (after the last, the first again), with a new project.
        /// </summary>
        internal void guiMaster_ChangeDeviceRequested(object sender, object param)
        {
            string[] ids = GenericUtilities.PropertyParser.GetNodeChildrenAttributeValueList("appParams/devices", "id");
            // Moves to the next id and wraps: ids {A, B, C} with current type id C gives (2 + 1) %
            // 3 = 0, so A. A type id not in the list gives IndexOf -1, so the first id.
            string id = ids[(Array.IndexOf(ids, _deviceAttributes.DeviceType.DeviceTypeId.ToString()) + 1) % ids.Length];
            _deviceAttributes = AppAttributes.GetDeviceAttribute(id);
            // The new current device is made before the old protocol manager is disposed and one
            // is built for the new attributes.
            CreateCurrentDevice(id);
            _protocolManager.Dispose();
            CreateProtocolManager();
            guiMaster_NewProjectRequested(sender, null);
        }

        internal void guiMaster_InitialMenuMatricialRequested(object sender, object param)
        {
            // The matricial initial menu starts a new project.
            guiMaster_NewProjectRequested(sender, null);
        }

        internal void guiMaster_GUIClosed(object sender, bool isSaveRequested)
        {
            // A requested save runs first, with the flag false; then the modules are disposed, the
            // shared data flow released, and the app folders and attributes file removed.
            if (isSaveRequested)
                guiMaster_SaveProjectRequested(sender, false);

            if (_sdc != null)
                _sdc.Dispose();
            _svm.Dispose();
            if (_validityManager != null)
                _validityManager.Dispose();
            _protocolManager.Dispose();
            if (_guiMaster != null)
                _guiMaster.Dispose();
            _dataFlow.Dispose();
            PlantDataFlowHelper.ReleaseInstance();
            AppFolderManager.UninitAppFolders();
            GenericUtilities.RemoveAppAttributesFile();
        }

        #endregion

        #region Plant

        internal void guiMaster_NewPlantRequested(object sender, object param)
        {
            // The plant manager's list is emptied to match the new plant.
            _dataFlow.NewPlant();
            if (_plantManager != null)
                _plantManager.Devices.Clear();
        }

        internal void guiMaster_OpenPlantRequested(object sender, object param)
        {
            bool cancel, no;
            // The list is rebuilt only when OpenPlant returns true and a plant manager exists;
            // each plant device is copied into a new Device.
            if (_dataFlow.OpenPlant(null, Owner, out cancel, out no) && _plantManager != null)
            {
                _plantManager.Devices.Clear();
                foreach (PlantDevice device in _dataFlow.GetDevices())
                    _plantManager.AddDevice(new Device { Guid = device.Guid, Id = device.DeviceId, DeviceType = device.DeviceType, ProjectName = device.ProjectName, MacAddress = device.MacAddress, PasswordOpen = device.PasswordOpen, ServicePack = device.ServicePack });
            }
        }

        internal void guiMaster_SavePlantRequested(object sender, object param)
        {
            bool cancel, no;
            // The plantNotSaved text is passed to SavePlant; only a boxed true in param sets the
            // flag after the fixed false.
            _dataFlow.SavePlant(Localize.GetString("plantNotSaved"), Owner, false, param is bool && (bool)param, out cancel, out no);
        }

        private IEnumerable<Device> SelectedDevices
        {
            // Empty when there is no plant manager, so the loops below then do nothing.
            get { return _plantManager != null ? _plantManager.SelectedDevices : new List<Device>(); }
        }

        internal void guiMaster_ConfigureDeviceRequested(object sender, object param)
        {
            // A Device passed in param wins over the first selected one; with neither, nothing
            // happens.
            Device device = (param as Device) ?? SelectedDevices.FirstOrDefault();
            if (device == null)
                return;
            _dataFlow.SetCurrentGuid(device.Guid);
            // The chosen device becomes current and its project is shown in the panel and
            // revalidated.
            ShowProject();
        }

        internal void guiMaster_AddDeviceRequested(object sender, object param)
        {
            // Without a Device in param, a new device of the selector's first device type is made.
            Device device = (param as Device) ?? _deviceSelector.NewDevice(_deviceSelector.DeviceTypes[0]);
            _dataFlow.AddDevice(device, null, AddDeviceMode.AddDevice);
            if (_plantManager != null)
                _plantManager.AddDevice(device);
        }

        private void plantManager_DeviceDropped(Device device)
        {
            // Dropped devices are added in DragDrop mode; this handler is only wired when the
            // plant manager exists.
            _dataFlow.AddDevice(device, null, AddDeviceMode.DragDrop);
            _plantManager.AddDevice(device);
        }

        internal void guiMaster_RemoveDeviceRequested(object sender, object param)
        {
            // The selection is copied first, because devices are removed from the plant manager
            // inside the loop.
            foreach (Device device in SelectedDevices.ToList())
            {
                _dataFlow.RemoveDevice(device.Guid);
                _plantManager.Devices.Remove(device);
            }
        }

        internal void guiMaster_ExportDeviceRequested(object sender, object param)
        {
            // The list's first two flags are passed in order to Export; without a list both are
            // false.
            List<bool> options = param as List<bool> ?? new List<bool> { false, false };
            foreach (Device device in SelectedDevices)
                _dataFlow.Export(Owner, device.Guid, options[0], options[1]);
        }

        internal void guiMaster_ImportDeviceRequested(object sender, object param)
        {
            // Each selected device is imported with the main form as owner.
            foreach (Device device in SelectedDevices)
                _dataFlow.Import(Owner, device.Guid);
        }

        #endregion
    }
}
