/*
 * Central dispatcher between the menu, the main window and the rest of the application. Most
 * command methods only raise the matching event, with this controller as sender and an optional
 * argument such as a bool, a file name or a list of two bools. A single instance is built on the
 * first GetInstance call. Its constructor stores the injected modules, prepares a placeholder
 * panel and lays out the main form according to the visual mode. The controller keeps shared UI
 * state (which panel is shown, whether monitoring runs, the last project status) and pushes it to
 * the main form through SetCommandStatus and to the status bar manager. Import, Exit and
 * SetLanguage first ask the user through dialogs and raise their event only on confirmation.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using calravia.GUIMaster.Utilities;
using CalraVia.Core.ParametersManagement;
using CalraVia.GUIMasterCommon;
using calravia.GUIMaster.Managers.ModBasServerMenu;
using System.Threading;

using CalraVia.Core.Resources;
using CalraVia.Protocol.ProtocolManager;
using CalraVia.Protocol.ProtocolManager.Model.Tests;
using CalraVia.Core.Exceptions;
using CalraVia.GUIMaster.Managers.LanguagesMenu;
using CalraVia.GUI.PlantManager;
using CalraVia.GUI.PlantManager.GUI;
using System.Resources;

#endregion

namespace calravia.GUIMaster.Managers
{
    /// <summary>
    /// Singleton.
    /// Questo oggetto è il cuore del gestore del flusso della GUI.
    /// Genera, riceve eventi e li smista.
    /// Per aggiungere azioni a quelle attualmente presenti, modificare le seguenti classi, considerate lasciando invariate quelle che non citate : <br/>
    /// AppController : _NomeAzione_ + "Requested" <br/>
    /// MainForm : _NomeAzione_ + "Handler" <br/>
    /// e le classi del MenuBar<br/>
    /// </summary>
    internal class AppController
    {
        // ========================= EVENTS ============================

        internal event GUIAskUserEventHandler ConfirmLanguageChangedRequested;
        /// <summary>
        /// Raised by Exit once the user has agreed to close; its argument tells handlers whether
        /// the user chose to save first.
        /// </summary>
        internal event GUIClosedEventHandler MainFormClosed;
        /// <summary>
        /// The handler's bool result becomes the result of SetLanguage and decides whether the new
        /// language is written to the ini file.
        /// </summary>
        internal event GUILanguageChangedEventHandler LanguageChanged;
        /// <summary>
        /// Each command event below is raised by the method of similar name with this controller as
        /// sender. Most pass null; SaveProject passes isSaveAs and Import passes the chosen file
        /// name.
        /// </summary>
        internal event GUICommandEventHandler InitialMenuMatricialRequested;
        internal event GUICommandEventHandler NewProjectRequested;
        internal event GUICommandEventHandler SaveProjectRequested;
        internal event GUICommandEventHandler OpenProjectRequested;
        internal event GUICommandEventHandler AppInfoRequested;
        internal event GUICommandEventHandler UploadRequested;
        internal event GUICommandEventHandler DownloadRequested;
        internal event GUICommandEventHandler UpdateFirmwareRequested;
        internal event GUICommandEventHandler DeviceInfoRequested;
        internal event GUICommandEventHandler ImportRequested;
        internal event GUICommandEventHandler PrintToFileRequested;
        internal event GUICommandEventHandler BeginMonitoringRequested;
        internal event GUICommandEventHandler StopMonitoringRequested;
        internal event GUICommandEventHandler ChangeDeviceRequested;
        internal event GUICommandEventHandler CSVExportRequested;
        internal event GUICommandEventHandler TestSelectionAndExecutionRequested;
        /// <summary>
        /// Raised by ShowModBasNodes with the edited node list, only after the dialog is closed
        /// with a result other than Cancel.
        /// </summary>
        internal event GUIModBasNodesVisibilityEventHandler
            ModBusNodesVisibilityChanged;

        /// <summary>
        /// ActivateLoggingRequested receives the active flag. ExportDeviceRequested receives a
        /// two-element bool list ordered isConfirm, isSaveAs, so handlers read it by index.
        /// </summary>
        internal event GUICommandEventHandler ActivateLoggingRequested;
        internal event GUICommandEventHandler NewPlantRequested;
        internal event GUICommandEventHandler OpenPlantRequested;
        internal event GUICommandEventHandler SavePlantRequested;
        internal event GUICommandEventHandler ConfigureDeviceRequested;
        internal event GUICommandEventHandler AddDeviceRequested;
        internal event GUICommandEventHandler RemoveDeviceRequested;
        internal event GUICommandEventHandler ExportDeviceRequested;
        internal event GUICommandEventHandler ImportDeviceRequested;

        // ========================= DATA MEMBERS ============================

        private readonly MainForm _mainForm;
        /// <summary>
        /// Not readonly because SetSdcModule can replace it later; it may be null, which BuildGUI
        /// checks before using it.
        /// </summary>
        private CalraVia.SDC.SDCManager _sdcModule;
        private readonly CalraVia.BTValidityManagerWpf.ValidityManager _validityManagerModule;
        private readonly StatusBarManager _statusbarManager;
        private readonly CalraVia.GUI.UPNPSearcher.UPNPSearcherManager _UPNPSearcherManagerModule;
        /// <summary>
        /// Stays null when no plant manager is passed in; PMSelectAll checks for that, while the
        /// HP050 layout uses it directly.
        /// </summary>
        private readonly CalraVia.GUI.PlantManager.PlantManagerManager _plantManagerManager;
        private readonly CalraVia.GUI.DeviceSelector.DeviceSelectorManager _deviceSelectorManager;
        /// <summary>
        /// Node list edited in the ShowModBasNodes dialog; SetModBusNodeList replaces it without
        /// raising any event.
        /// </summary>
        private List<GenericTreeItem> _modBusNodes = new List<GenericTreeItem>();
        /// <summary>
        /// Created for every visual mode, but only placed in the main panel in NoDevice mode.
        /// </summary>
        private readonly NothingPanel _nothingPanel;

        private readonly string _imagePath;

        /// <summary>
        /// _nothingPanelVisible and _monitoringStarted are passed to the main form by
        /// SetCommandStatus; _sdcVisible stops SetSDCVisible from adding the SDC control twice.
        /// </summary>
        private bool _nothingPanelVisible;
        private bool _sdcVisible;
        private bool _monitoringStarted;
        /// <summary>
        /// Last value given to SetProjectStatus; Exit reads its Modified flag through
        /// IsProjectModified to decide whether to offer saving.
        /// </summary>
        private ProjectStatus _projectStatus;
        /// <summary>
        /// Fixed at construction; selects which controls BuildGUI places on the main form.
        /// </summary>
        private readonly GuiMasterVisualMode _visualMode;

        // ========================= METHODS/CLOSURES ============================

        /// <summary>
        /// Costruttore privato - Implementa il Singleton
        /// </summary>
        private AppController(MainForm mainForm, CalraVia.SDC.SDCManager sdcModule, CalraVia.BTValidityManagerWpf.ValidityManager validityManagerModule, StatusBarManager statusbarManager, GuiMasterVisualMode visualMode, 
                              string imagePath,
                              CalraVia.GUI.UPNPSearcher.UPNPSearcherManager uPNPSearcherManager, PlantManagerManager plantManagerManager,
                              CalraVia.GUI.DeviceSelector.DeviceSelectorManager deviceSelectorManager)
        {
            _imagePath = imagePath;
            _visualMode = visualMode;

            // store component modules
            _mainForm = mainForm;
            _sdcModule = sdcModule;
            _validityManagerModule = validityManagerModule;
            _UPNPSearcherManagerModule = uPNPSearcherManager;
            _deviceSelectorManager = deviceSelectorManager;
            // Without a plant manager argument the readonly field keeps its default null.
            if (plantManagerManager != null)
                _plantManagerManager = plantManagerManager;
            _statusbarManager = statusbarManager;

            _nothingPanel = new NothingPanel();
            _nothingPanel.Dock = DockStyle.Fill;
            // The image is loaded only when a path was supplied; otherwise the panel shows no
            // image.
            if (!string.IsNullOrEmpty(_imagePath))
                _nothingPanel.SetImage(_imagePath);

            // Must run last, because BuildGUI reads every module stored above.
            BuildGUI();
        }

        /// <summary>
        /// Taken only by ReleaseInstance.
        /// </summary>
        private static readonly object _lockObj = new object();
        /// <summary>
        /// stores an unique instance of AppController
        /// </summary>
        private static AppController _instance;

        /// <summary>
        /// provides an istance of AppController
        /// </summary>
        /// <param name="mainForm"></param>
        /// <param name="sdcModule"></param>
        /// <param name="validityManagerModule"></param>
        /// <param name="statusbarManager"></param>
        /// <param name="visualMode"></param>
        /// <param name="imagePath"></param>
        /// <param name="uPNPSearcherManager"></param>
        /// <param name="plantManagerManager"></param>
        /// <param name="deviceSelectorManager"></param>
        /// <returns></returns>
        internal static AppController GetInstance(MainForm mainForm, CalraVia.SDC.SDCManager sdcModule,
                        CalraVia.BTValidityManagerWpf.ValidityManager validityManagerModule,
            StatusBarManager statusbarManager, GuiMasterVisualMode visualMode, string imagePath, 
            CalraVia.GUI.UPNPSearcher.UPNPSearcherManager uPNPSearcherManager,
            PlantManagerManager plantManagerManager,
            CalraVia.GUI.DeviceSelector.DeviceSelectorManager deviceSelectorManager)
        {
            // The first call creates the controller with the given arguments. Every later call
            // returns that same object and ignores its arguments until ReleaseInstance clears it.
            return _instance ??
                   (_instance = new AppController(mainForm, sdcModule, validityManagerModule, statusbarManager, visualMode, imagePath, uPNPSearcherManager, plantManagerManager, deviceSelectorManager));
        }

        /// <summary>
        /// delete an istance of AppController
        /// </summary>
        internal static void ReleaseInstance()
        {
            lock (_lockObj)
            {
                // After this, the next GetInstance call builds a new controller with fresh
                // arguments.
                _instance = null;
            }
        }

        /// <summary>
        /// Shows the dialog for managing ModBas nodes
        /// </summary>
        internal void ShowModBasNodes()
        {
            // The selector is built with the current application language and the resource text
            // id, then given the shared theme and the current UI culture so it matches the main
            // window.
            CalraVia.GUI.CommonComponents.ParamSelection.TreeParamSelector paramsTree = new CalraVia.GUI.CommonComponents.ParamSelection.TreeParamSelector(GenericUtilities.AppLanguage, GenericUtilities.ResourceManager.TextID);
            paramsTree.Theme = GenericUtilities.ThemeParser;
            paramsTree.UICulture = Thread.CurrentThread.CurrentUICulture;

            paramsTree.SetData(_modBusNodes);
            paramsTree.ShowDialog();
            // Cancel keeps the previous node list and raises no event.
            if (paramsTree.DialogResult == DialogResult.Cancel)
                return;
            // Any other result takes the edited list from the dialog and sends it to subscribers.
            _modBusNodes = paramsTree.GetData();
            if (ModBusNodesVisibilityChanged != null)
                ModBusNodesVisibilityChanged(this, _modBusNodes);
        }

        internal void SelectAndExecuteTests(ProtocolManager protocolManager,
                                Tests tests)
        {
            ModbusTestForm modbusTestForm = new ModbusTestForm();
            modbusTestForm.Init(tests, protocolManager);

            // The dialog is modal and owned by the main form, so this call returns only once the
            // test form closes; UnInit is then called on it.
            modbusTestForm.ShowDialog(_mainForm);
            DialogResult result = modbusTestForm.DialogResult;

            modbusTestForm.UnInit();
        }

        internal void CallInitialMenuMatricial()
        {
            // Like the other command methods, this does nothing when no handler is attached.
            if (InitialMenuMatricialRequested != null)
                InitialMenuMatricialRequested(this, null);
        }

        internal void NewProject()
        {
            if (NewProjectRequested != null)
                NewProjectRequested(this, null);
        }

        internal void SaveProject(bool isSaveAs)
        {
            // The flag lets the single save handler tell "Save" from "Save as".
            if (SaveProjectRequested != null)
                SaveProjectRequested(this, isSaveAs);
        }

        internal void OpenProject()
        {
            if (OpenProjectRequested != null)
                OpenProjectRequested(this, null);
        }

        internal void ShowAppInfo()
        {
            if (AppInfoRequested != null)
                AppInfoRequested(this, null);
        }

        internal void DoUpload()
        {
            if (UploadRequested != null)
                UploadRequested(this, null);
        }

        internal void DoDownload()
        {
            if (DownloadRequested != null)
                DownloadRequested(this, null);
        }

        internal void DoUpdateFirmware()
        {
            if (UpdateFirmwareRequested != null)
                UpdateFirmwareRequested(this, null);
        }

        internal void DoRequestDeviceInfo()
        {
            if (DeviceInfoRequested != null)
                DeviceInfoRequested(this, null);
        }

        internal void DoTestSelectionAndExecution()
        {
            if (TestSelectionAndExecutionRequested != null)
                TestSelectionAndExecutionRequested(this, null);
        }

        internal void DoCSVExport()
        {
            if (CSVExportRequested != null)
                CSVExportRequested(this, null);
        }

        internal void DoActivateLogs(bool active)
        {
            // The handler receives the requested logging state.
            if (ActivateLoggingRequested != null)
                ActivateLoggingRequested(this, active);
        }

        internal void Import()
        {
            // The file filter comes from the resources.
            string filter =
                GenericUtilities.ResourceManager.GetString("mhzFileFilter");
            // When the returned text contains NOSTRING, the fixed MHZ filter is used instead.
            if (filter.Contains("NOSTRING"))
                filter = "*.MHZ|*.MHZ"; // default filter
            OpenFileDialog dlg = new OpenFileDialog();
            dlg.Filter = filter;
            // Cancelling the file dialog ends the import before any confirmation is asked.
            if (dlg.ShowDialog() != DialogResult.OK)
                return;
            string fileName = dlg.FileName;

            // chiedo conferma
            string cap = GenericUtilities.ResourceManager.GetString("confirmDataImportCaption");
            string msg = GenericUtilities.ResourceManager.GetString("confirmDataImportText");
            // Only OK on this warning raises ImportRequested with the chosen path; Cancel drops
            // the selection.
            if (MessageBox.Show(null,msg, cap, MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) != DialogResult.OK)
                return;

            if (ImportRequested != null)
                ImportRequested(this, fileName);
        }

        internal void PrintToFile()
        {
            if (PrintToFileRequested != null)
                PrintToFileRequested(this, null);
        }

        internal void BeginMonitoring()
        {
            // The monitoring flag changes only when a handler is attached. It is set after the
            // handler returns, so an exception from the handler leaves the flag and the command
            // states as they were.
            if (BeginMonitoringRequested != null)
            {
                BeginMonitoringRequested(this, null);
                _monitoringStarted = true;
                SetCommandStatus();
            }
        }

        internal void StopMonitoring()
        {
            // Mirrors BeginMonitoring: the flag is cleared and the commands refreshed only after a
            // handler has run.
            if (StopMonitoringRequested != null)
            {
                StopMonitoringRequested(this, null);
                _monitoringStarted = false;
                SetCommandStatus();
            }
        }

        internal void ChangeDevice()
        {
            if (ChangeDeviceRequested != null)
                ChangeDeviceRequested(this, null);
        }

        /// <summary>
        /// The plant commands follow the same pattern as the project commands: each raises its
        /// event when a handler is attached.
        /// </summary>
        public void NewPlant()
        {
            if (NewPlantRequested != null)
            {
                NewPlantRequested(this, null);
            }            
        }

        public void OpenPlant()
        {
            if (OpenPlantRequested != null)
            {
                OpenPlantRequested(this, null);
            }
        }


        public void SavePlant(bool isSaveAs)
        {
            if (SavePlantRequested != null)
            {
                SavePlantRequested(this, isSaveAs);
            }
        }

        /// <summary>
        /// Unlike the other commands, this calls the plant manager directly, without an event, and
        /// does nothing when no plant manager was given.
        /// </summary>
        public void PMSelectAll(bool select)
        {
            if (_plantManagerManager != null)
            {
                _plantManagerManager.SelectAll(select);
            }
        }

        public void AddDevice()
        {
            if (AddDeviceRequested != null)
            {
                AddDeviceRequested(this, null);
            }
        }

        public void RemoveDevices()
        {
            if (RemoveDeviceRequested != null)
            {
                RemoveDeviceRequested(this, null);
            }
        }

        public void ExportDevice(bool isConfirm, bool isSaveAs)
        {
            if (ExportDeviceRequested != null)
            {
                // For example, ExportDevice(true, false) sends the list {true, false}.
                ExportDeviceRequested(this, new List<bool>{isConfirm, isSaveAs});
            }
        }

        public void ImportDevice()
        {
            if (ImportDeviceRequested != null)
            {
                ImportDeviceRequested(this, null);
            }
        }

        /// <summary>
        /// Delegates to the private method, which raises ConfigureDeviceRequested.
        /// </summary>
        public void ConfigureDevice()
        {
            DoConfigureDevice();
        }

        private void DoConfigureDevice()
        {
            if (ConfigureDeviceRequested != null)
            {
                ConfigureDeviceRequested(this, null);
            }
        }

        internal void SetSdcModule(CalraVia.SDC.SDCManager sdcModule)
        {
            try
            {
                // Layout is suspended while the SDC control is swapped in, so the main form
                // redraws once.
                _mainForm.SuspendLayout();
                _sdcModule = sdcModule;
                // A null module is stored, but no control is added to the main panel.
                if (_sdcModule != null)
                    _mainForm.AddWindowsFormControlToMainPanel(
                        _sdcModule.Sdc);
                _mainForm.ResumeLayout();
            }
            catch(Exception e)
            {
                // A BTException is rethrown as it is; any other exception is replaced by a
                // BTException carrying the localized err.UnableSetSdcModule text.
                if (e is BTException)
                    throw e;
                throw new BTException(
                    GenericUtilities.ResourceManager.GetString(
                        "err.UnableSetSdcModule"));
            }
        }

        internal void SetModBusNodeList(List<GenericTreeItem> modBusNodes)
        {
            _modBusNodes = modBusNodes;
        }

        internal void SetProjectStatus(ProjectStatus projectStatus)
        {
            // The status is stored for IsProjectModified and shown on the status bar with a null
            // file name.
            _projectStatus = projectStatus;
            _statusbarManager.UpdateStatusBar(projectStatus, null);
        }

        internal void SetProjectValidity(bool isProjectValid)
        {
            _statusbarManager.UpdateValidityIcon(isProjectValid);
        }

        internal void SetFileName(string fileName)
        {
            // Shows the file name with status NotDefined; the stored _projectStatus is not
            // changed.
            _statusbarManager.UpdateStatusBar(ProjectStatus.NotDefined, fileName);
        }

        internal void StartRotatingBar()
        {
            _statusbarManager.StartRotatingBar();
        }

        internal void StopRotatingBar()
        {
            _statusbarManager.StopRotatingBar();
        }

        /// <summary>
        /// prgMaxValue sets the progress range; ReportProgress later sends values within it.
        /// </summary>
        internal void StartProgressWait(int prgMaxValue)
        {
            _statusbarManager.StartProgressWait(prgMaxValue);
        }

        internal void StopProgressWait()
        {
            _statusbarManager.StopProgressWait();
        }

        internal void ReportProgress(int prgValue)
        {
            _statusbarManager.ReportProgress(prgValue);
        }

        internal bool Exit(bool doAskSaving)
        {
            // The general close confirmation comes first; refusing it keeps the application open
            // without any save question.
            if (!GenericUtilities.AskUserCloseApp())
                return false; // user wants to remain in the application

            bool saveNow = false;
            // Saving is offered only when the caller asks for it and the project carries the
            // Modified flag. Yes sets saveNow, No closes without saving, and Cancel keeps the
            // application open.
            if (doAskSaving && IsProjectModified())
            {
                DialogResult result = MessageBox.Show(
                                       GenericUtilities.GetString(
                                       "mainForm.message.confirmSave"),
                                       AppAttributes.SoftwareFriendlyName.Replace(
                                                                         '_', ' '), 
                                       MessageBoxButtons.YesNoCancel,
                                       MessageBoxIcon.Warning);
                switch (result)
                {
                    case DialogResult.Cancel:
                        return false; // user wants to remain in the application
                    case DialogResult.Yes:
                        saveNow = true; break;
                }
            }

            // Subscribers receive saveNow. The method returns true even when no handler is
            // attached.
            if (MainFormClosed != null)
                MainFormClosed(this, saveNow);
            return true; // user wants to close the application
        }

        internal bool UserConfirmLanguageChange(string language)
        {
            // Returns the handler's answer to whether the language change may go ahead.
            return ConfirmLanguageChangedRequested(language);     
        }

        internal bool SetLanguage(string languageCode, Form form)
        {
            bool success = true;
            // The application language is stored with underscores ("en-US" becomes "en_US"). The
            // resource manager is reinitialized after this, so later lookups, including the status
            // bar texts, use the new language.
            GenericUtilities.AppLanguage = languageCode.Replace('-', '_');
            GenericUtilities.InitResourceManager();             

            _statusbarManager.SetLanguageId();

            // Culture lookup uses the hyphen form, so "en_US" becomes "en-US".
            Thread.CurrentThread.CurrentUICulture = GenericUtilities.GetCulture(languageCode.Replace('_', '-'));
            // Right-to-left layout is switched on only when the new UI culture equals the culture
            // stored under "ar" in CultureHT.
            GenericUtilities.ThemeParser.RightToLeft = Thread.CurrentThread.CurrentUICulture == GenericUtilities.CultureHT["ar"];
            GenericUtilities.
                ThemeParser.ApplyTheme(form);
            // The theme is applied to the calling form and also to the main form when the caller
            // is another form, so both windows show the new language and direction.
            if (AppHelper.AppMainForm != null && !(form is MainForm))
                GenericUtilities.ThemeParser.ApplyTheme(
                    AppHelper.AppMainForm);
            // segnalo al resto dell'applicazione il cambio lingua
            if (LanguageChanged != null)
                success = LanguageChanged(this, languageCode.Replace('-', '_'));
            // The language is persisted to the ini file only when the change succeeded.
            if (success)
            {
                IniFileManager.SetLanguage(languageCode.Replace('-', '_'));
            }

            return success;
        }

        // ========================= PRIVATE METHODS/CLOSURES ============================

        private void BuildGUI()
        {
            // Tab order puts the SDC control first (0) and the validity control second (1).
            if (_sdcModule != null)
            {
                _sdcModule.Sdc.TabIndex = 0;
            }

            _validityManagerModule.BTValidityGUI.TabIndex = 1;

            // Modult shows the SDC control; NoDevice shows the placeholder and hides the
            // validator; HP050 adds the plant manager WPF control, the searcher and the device
            // selector, with the searcher and selector pinned.
            switch (_visualMode)
            {
                case GuiMasterVisualMode.Modult:
                    // This relies on _sdcModule being set, because SetSDCVisible reads its Sdc
                    // control.
                    SetSDCVisible();
                    _mainForm.SetValidatorVisibility(GenericUtilities.IsValidatorVisible);
                    break;
                case GuiMasterVisualMode.NoDevice:
                    SetMainPanelContent(_nothingPanel);
                    _nothingPanelVisible = true;
                    _sdcVisible = false;
                    _mainForm.SetValidatorVisibility(false);
                    break;
                case GuiMasterVisualMode.HP050:
                    // HP050 needs the plant manager, the UPnP searcher and the device selector
                    // modules to be non-null.
                    _mainForm.AddWpfControlToMainPanel(_plantManagerManager._BTPlantManagerGUI);
                    _mainForm.AddSearcher(_UPNPSearcherManagerModule.UPNPSearcherUserControlGUI);
                    _mainForm.AddSelector(_deviceSelectorManager.DeviceSelectorGUI);
                    _sdcVisible = false;
                    _nothingPanelVisible = false;
                    _mainForm.SetValidatorVisibility(GenericUtilities.IsValidatorVisible);
                    _mainForm.PinSearcher(true);
                    _mainForm.PinSelector(true);
                    break;
            }
            // The validator is added after the switch, so it is added in every mode.
            _mainForm.AddValidator(_validityManagerModule.BTValidityGUI);
        }

        private void SetMainPanelContent(Control ctrl)
        {
            _mainForm.AddWindowsFormControlToMainPanel(ctrl);
        }

        private bool IsProjectModified()
        {
            // A bit test on the stored flags: the result is true whenever Modified is among the
            // set flags, whatever other flags are also set.
            return (_projectStatus & ProjectStatus.Modified) == ProjectStatus.Modified;
        }

        internal void SetSDCVisible()
        {
            // Guard against adding the SDC control again when it is already shown.
            if (_sdcVisible)
                return;

            // Replaces the main panel content with the SDC control, then records that the
            // placeholder is no longer shown and refreshes the commands.
            SetMainPanelContent(_sdcModule.Sdc);
            _sdcVisible = true;
            _nothingPanelVisible = false;
            SetCommandStatus();
        }

        internal void SetCommandStatus()
        {
            // The main form enables or disables commands from these two flags, the placeholder
            // flag and the monitoring flag.
            _mainForm.SetCommandStatus(_nothingPanelVisible,
                                    _monitoringStarted);
        }

        internal void EnablePlantMenu(DeviceSelectionMode deviceSelectionMode)
        {
            // Passes the device selection mode to the main form, which enables the plant menu
            // items accordingly.
            _mainForm.EnablePlantMenu(deviceSelectionMode);
        }
    }
}
