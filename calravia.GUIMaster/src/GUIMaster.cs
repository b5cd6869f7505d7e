/*
 * Wraps the application's main form controller behind one object. The constructor hands the theme
 * parser, the application attributes and the supplied modules to static helpers, then attaches a
 * private handler to each of the controller's request events. Each handler checks whether the
 * matching public event on this class has subscribers and, if so, raises it with the same payload,
 * so hosts listen here rather than on the controller. The public methods work the other way,
 * passing project status, progress, node lists, tests and device data down to the controller, the
 * main form or AppAttributes. Dispose detaches exactly the subscriptions the constructor made, so
 * both lists must be kept in step.
 */
using CalraVia.Core;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Resources;
using CalraVia.GUI.Template.v2;
using calravia.GUIMaster.Utilities;
using CalraVia.GUIMasterCommon;
using CalraVia.SDC;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using CalraVia.BTValidityManagerWpf;
using CalraVia.GUI.UPNPSearcher;
using CalraVia.GUI.PlantManager;
using CalraVia.GUI.DeviceSelector;
using CalraVia.Core.ParametersManagement;
using CalraVia.Protocol.ProtocolManager;
using CalraVia.Protocol.ProtocolManager.Model.Tests;
using CalraVia.GUI.PlantManager.GUI;

namespace calravia.GUIMaster
{
    /// <summary>
    /// Inherits from GUIMasterModule and overrides its ErrorCollected event and ChangeLanguage
    /// method; every other member here is declared by this class.
    /// </summary>
    public class GUIMaster : GUIMasterModule
    {
        #region Fields
        #region Events Handlers
        /// <summary>
        /// Backing delegates for the public events declared below. Each stays null until a host
        /// attaches a handler, and every forwarding handler tests its field for null before
        /// invoking it, so a request with no subscriber is dropped without error.
        /// </summary>
        private ErrorCollectedEventHandler        _errorCollectedEvent;
        private GUIClosedEventHandler             _GUIClosedEvent;
        private GUILanguageChangedEventHandler    _languageChangedEvent;
        private GUICommandEventHandler            _newProjectRequestedEvent;
        private GUICommandEventHandler            _saveProjectEvent;
        private GUICommandEventHandler            _openProjectRequestedEvent;
        private GUICommandEventHandler            _appInfoRequestedEvent;
        /// <summary>
        /// Backs the public UploadRequested event; the field name is spelled _uploadRequesteEvent
        /// and must be used as is in both accessors and in Controller_UploadRequested.
        /// </summary>
        private GUICommandEventHandler            _uploadRequesteEvent;
        private GUICommandEventHandler            _downloadRequestedEvent;
        private GUICommandEventHandler            _updateFirmwareRequestedEvent;
        private GUICommandEventHandler            _deviceInfoRequestedEvent;
        /// <summary>
        /// Backs the public ImportRequested event, which is fed by the controller's ImportRequested
        /// event through Controller_ImportRequested.
        /// </summary>
        private GUICommandEventHandler            _importUserConfigurationRequested;
        private GUICommandEventHandler            _printToFileRequestedEvent;
        private GUICommandEventHandler            _beginMonitoringRequestedEvent;
        private GUICommandEventHandler            _stopMonitoringRequestedEvent;
        private GUICommandEventHandler            _changeDeviceRequestedEvent;
        /// <summary>
        /// Backs ModBasNodesVisibilityChanged, whose payload is a list of GenericTreeItem rather
        /// than a plain object parameter.
        /// </summary>
        private GUIModBasNodesVisibilityEventHandler _modBasNodesVisibilityChangedEvent;
        /// <summary>
        /// Backs ConfirmLanguageChangedRequested. Unlike the command events, its delegate returns a
        /// bool, and Controller_ConfirmLanguageChangedRequested passes that value back to the
        /// controller.
        /// </summary>
        private GUIAskUserEventHandler            _confirmoLanguageChangedRequestedEvent;
        private GUICommandEventHandler            _CSVExportRequestedEvent;
        /// <summary>
        /// Backs the public event TestSelectionAndRunSelected, which is fed by the controller's
        /// TestSelectionAndExecutionRequested event; the public name differs from both this field
        /// and the controller event.
        /// </summary>
        private GUICommandEventHandler            _testSelectionAndExecutionRequestedEvent;
        private GUICommandEventHandler            _activateLoggingRequestedEvent;
        private GUICommandEventHandler            _initialMenuMatricialRequestedEvent;
        private GUICommandEventHandler            _newPlantRequestedEvent;
        private GUICommandEventHandler            _openPlantRequestedEvent;
        private GUICommandEventHandler            _savePlantRequestedEvent;
        private GUICommandEventHandler            _configureDeviceRequestedEvent;
        private GUICommandEventHandler            _addDeviceRequestedEvent;
        private GUICommandEventHandler            _removeDeviceRequestedEvent;
        private GUICommandEventHandler            _exportDeviceRequestedEvent;
        private GUICommandEventHandler            _importDeviceRequestedEvent;
        #endregion
        #endregion
       
        #region Constructors
        /// <summary>
        /// Every argument goes to static helpers rather than to fields of this instance, so the
        /// settings are shared by the whole process. Creating a second GUIMaster stores its
        /// arguments over the first one's and attaches a second set of handlers to the same
        /// controller.
        /// </summary>
        public GUIMaster(BTThemeParser themeParser, 
                         Hashtable appAttributesHT, 
                         bool textID, 
                         bool isValidatorVisible, 
                         MenuItems menuItems, 
                         SDCManager sdcModule, 
                         ValidityManager validityManagerModule,
                         GuiMasterVisualMode visualMode,
                         string imagePath,
                         UPNPSearcherManager uPNPSearcherManager,
                         PlantManagerManager plantManagerManager,
                         DeviceSelectorManager deviceSelectorManager)
        {
            // Any exception from the setup steps or from subscribing is caught and turned into a
            // BTException with the cantConstructGUIMaster code, so callers see a single error type
            // whatever step failed.
            try
            {
                // Logged before any setup, so the log shows that construction began even when a
                // later step throws.
                LogManager.Log("--> GUIMaster lauched");
                
                // Theme Parser
                GenericUtilities.ThemeParser = themeParser;
                // AppBarAttributes (AppName, AppVersion etc.)
                GenericUtilities.GetAppAttributes(appAttributesHT);
                // Init All Resources ModuleStatic Variables and ModuleController
                GenericUtilities.InitApplication(isValidatorVisible, menuItems, sdcModule, validityManagerModule, visualMode,imagePath, uPNPSearcherManager,plantManagerManager,deviceSelectorManager);
                // Setting ResourceManager
                GenericUtilities.ResourceManager.TextID = textID;

                // Subscription runs last, after InitApplication and the ResourceManager setting,
                // so the controller is reached only once the initialization steps above have
                // completed.
                AssignEventHandlers();
            }
            catch (Exception ex)
            {
                // ErrorCollected is raised only if a handler is already attached; the exception is
                // rethrown in either case.
                if (_errorCollectedEvent != null)
                {
                    _errorCollectedEvent(this, new BTException((int)ErrorCodes.cantConstructGUIMaster, ex));
                }
                // The caught exception goes into a new BTException with the same error code, and
                // that exception leaves the constructor, so construction fails instead of
                // returning a half-initialized object.
                throw new BTException((int)ErrorCodes.cantConstructGUIMaster, ex);
            }     
        }       

        
        /// <summary>
        /// Attaches one private handler to each of the 29 controller events. The set must match
        /// UnassignEventHandlers entry for entry; any handler left attached keeps this instance
        /// reachable from the controller, because the delegate holds a reference to it.
        /// </summary>
        private void AssignEventHandlers()
        {
            // Closing the main form does not detach anything here; only Dispose does.
            AppHelper.Controller.MainFormClosed        += Controller_MainFormClosed;
            AppHelper.Controller.LanguageChanged       += Controller_LanguageChanged;
            AppHelper.Controller.InitialMenuMatricialRequested += Controller_InitialMenuMatricialRequested;
            AppHelper.Controller.NewProjectRequested   += Controller_NewProjectRequested;
            AppHelper.Controller.SaveProjectRequested  += Controller_SaveProjectRequested;
            AppHelper.Controller.OpenProjectRequested  += Controller_OpenProjectRequested;
            AppHelper.Controller.AppInfoRequested      += Controller_AppInfoRequested;
            AppHelper.Controller.UploadRequested       += Controller_UploadRequested;
            AppHelper.Controller.DownloadRequested     += Controller_DownloadRequested;
            AppHelper.Controller.UpdateFirmwareRequested += Controller_UpdateFirmwareRequested;
            AppHelper.Controller.DeviceInfoRequested   += Controller_DeviceInfoRequested;
            AppHelper.Controller.ImportRequested       += Controller_ImportRequested;
            AppHelper.Controller.PrintToFileRequested  += Controller_PrintToFileRequested;
            AppHelper.Controller.BeginMonitoringRequested += Controller_BeginMonitoringRequested;
            AppHelper.Controller.StopMonitoringRequested  += Controller_StopMonitoringRequested;
            AppHelper.Controller.ChangeDeviceRequested    += Controller_ChangeDeviceRequested;
            // The controller event is named ModBusNodesVisibilityChanged while the handler and the
            // public event use ModBas; these names have to be kept exactly as they stand.
            AppHelper.Controller.ModBusNodesVisibilityChanged += Controller_ModBasNodesVisibilityChanged;
            AppHelper.Controller.CSVExportRequested += Controller_CSVExportRequested;
            // This controller event expects a bool back, which
            // Controller_ConfirmLanguageChangedRequested supplies.
            AppHelper.Controller.ConfirmLanguageChangedRequested += Controller_ConfirmLanguageChangedRequested;
            AppHelper.Controller.TestSelectionAndExecutionRequested += Controller_TestSelectionAndExecutionRequested;
            AppHelper.Controller.ActivateLoggingRequested += Controller_ActivateLoggingRequested;
            AppHelper.Controller.NewPlantRequested += Controller_NewPlantRequested;
            AppHelper.Controller.OpenPlantRequested += Controller_OpenPlantRequested;
            AppHelper.Controller.SavePlantRequested += Controller_SavePlantRequested;
            AppHelper.Controller.ConfigureDeviceRequested += Controller_ConfigureDeviceRequested;
            AppHelper.Controller.AddDeviceRequested += Controller_AddDeviceRequested;
            AppHelper.Controller.RemoveDeviceRequested += Controller_RemoveDeviceRequested;
            AppHelper.Controller.ExportDeviceRequested += Controller_ExportDeviceRequested;
            AppHelper.Controller.ImportDeviceRequested += Controller_ImportDeviceRequested;
        }

        /// <summary>
        /// Removes the same handlers that AssignEventHandlers added, using the same method groups.
        /// Delegate removal matches on target and method, so each line detaches exactly the handler
        /// this instance attached. It is called only from Dispose.
        /// </summary>
        private void UnassignEventHandlers()
        {
            AppHelper.Controller.MainFormClosed -= Controller_MainFormClosed;
            AppHelper.Controller.LanguageChanged -= Controller_LanguageChanged;
            AppHelper.Controller.InitialMenuMatricialRequested -= Controller_InitialMenuMatricialRequested;
            AppHelper.Controller.NewProjectRequested -= Controller_NewProjectRequested;
            AppHelper.Controller.SaveProjectRequested -= Controller_SaveProjectRequested;
            AppHelper.Controller.OpenProjectRequested -= Controller_OpenProjectRequested;
            AppHelper.Controller.AppInfoRequested -= Controller_AppInfoRequested;
            AppHelper.Controller.UploadRequested -= Controller_UploadRequested;
            AppHelper.Controller.DownloadRequested -= Controller_DownloadRequested;
            AppHelper.Controller.UpdateFirmwareRequested -= Controller_UpdateFirmwareRequested;
            AppHelper.Controller.DeviceInfoRequested -= Controller_DeviceInfoRequested;
            AppHelper.Controller.ImportRequested -= Controller_ImportRequested;
            AppHelper.Controller.PrintToFileRequested -= Controller_PrintToFileRequested;
            AppHelper.Controller.BeginMonitoringRequested -= Controller_BeginMonitoringRequested;
            AppHelper.Controller.StopMonitoringRequested -= Controller_StopMonitoringRequested;
            AppHelper.Controller.ChangeDeviceRequested -= Controller_ChangeDeviceRequested;
            AppHelper.Controller.ModBusNodesVisibilityChanged -= Controller_ModBasNodesVisibilityChanged;
            AppHelper.Controller.CSVExportRequested -= Controller_CSVExportRequested;
            AppHelper.Controller.ConfirmLanguageChangedRequested -= Controller_ConfirmLanguageChangedRequested;
            AppHelper.Controller.TestSelectionAndExecutionRequested -= Controller_TestSelectionAndExecutionRequested;
            AppHelper.Controller.ActivateLoggingRequested -= Controller_ActivateLoggingRequested;
            AppHelper.Controller.NewPlantRequested -= Controller_NewPlantRequested;
            AppHelper.Controller.OpenPlantRequested -= Controller_OpenPlantRequested;
            AppHelper.Controller.SavePlantRequested -= Controller_SavePlantRequested;
            AppHelper.Controller.ConfigureDeviceRequested -= Controller_ConfigureDeviceRequested;
            AppHelper.Controller.AddDeviceRequested -= Controller_AddDeviceRequested;
            AppHelper.Controller.RemoveDeviceRequested -= Controller_RemoveDeviceRequested;
            AppHelper.Controller.ExportDeviceRequested -= Controller_ExportDeviceRequested;
            AppHelper.Controller.ImportDeviceRequested -= Controller_ImportDeviceRequested;
        }
        #endregion

        #region Events
        /// <summary>
        /// Is emitted only when 
        /// an unexpected error occurred.
        /// </summary>
        public sealed override event ErrorCollectedEventHandler ErrorCollected
        {
            // The custom accessors lock on this instance while combining and removing delegates,
            // so that two threads adding handlers at the same time cannot lose one. Every event in
            // this class uses the same pattern. Within this class, ErrorCollected is raised only
            // from the constructor's catch block.
            add
            {
                lock (this)
                {
                    _errorCollectedEvent += value;
                }
            }
            // Removing a handler that was never added leaves the delegate unchanged; removing the
            // last handler sets the field back to null.
            remove
            {
                lock (this)
                {
                    _errorCollectedEvent -= value;
                }
            }

        }
        /// <summary>
        /// Emitted when GUI Master is closed.
        /// </summary>
        public event GUIClosedEventHandler GUIClosed
        {
            // Raised from Controller_MainFormClosed, with this instance as sender and the
            // controller's flag telling whether saving was requested.
            add
            {
                lock (this)
                {
                    _GUIClosedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _GUIClosedEvent -= value;
                }
            }

        }

        /// <summary>
        /// Emitted when  Language is Changed
        /// </summary>
        public event GUILanguageChangedEventHandler GUILanguageChanged
        {
            // The handler attached here decides the bool that Controller_LanguageChanged returns
            // to the controller. With several handlers attached, only the last one's return value
            // counts, because invoking a multicast delegate yields the result of its final call.
            add
            {
                lock (this)
                {
                    _languageChangedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _languageChangedEvent -= value;
                }
            }

        }

        /// <summary>
        /// Emitted when NewProject tool has been pressed. A new Project is requested
        /// </summary>
        public event GUICommandEventHandler NewProjectRequested
        {
            // Raised by Controller_NewProjectRequested with this GUIMaster as sender; the
            // controller's sender is not passed on.
            add
            {
                lock (this)
                {
                    _newProjectRequestedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _newProjectRequestedEvent -= value;
                }
            }

        }

        /// <summary>
        /// Emitted when Save Project has been pressed
        /// </summary>
        public event GUICommandEventHandler SaveProjectRequested
        {
            // Raised by Controller_SaveProjectRequested, which replaces the controller's sender
            // with this instance and forwards the payload unchanged.
            add
            {
                lock (this)
                {
                    _saveProjectEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _saveProjectEvent -= value;
                }
            }

        }

        /// <summary>
        /// Emitted when OpenProject has been pressed. A new project is requested to be loded
        /// </summary>
        public event GUICommandEventHandler OpenProjectRequested
        {
            // Raised with this instance as sender and the controller's payload, the same pattern
            // as the other project commands.
            add
            {
                lock (this)
                {
                    _openProjectRequestedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _openProjectRequestedEvent -= value;
                }
            }

        }

        /// <summary>
        /// Emitted when AppInfo has been pressed. Info about the App is requested
        /// </summary>
        public event GUICommandEventHandler AppInfoRequested
        {
            // Raised with this instance as sender by Controller_AppInfoRequested, grouped there
            // with the project commands.
            add
            {
                lock (this)
                {
                    _appInfoRequestedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _appInfoRequestedEvent -= value;
                }
            }

        }

        /// <summary>
        /// Emitted when Upload has been pressed.
        /// </summary>
        public event GUICommandEventHandler UploadRequested
        {
            // Uses the backing field _uploadRequesteEvent and is raised with this instance as
            // sender.
            add
            {
                lock (this)
                {
                    _uploadRequesteEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _uploadRequesteEvent -= value;
                }
            }

        }

        /// <summary>
        /// Emitted when download has been pressed.
        /// </summary>
        public event GUICommandEventHandler DownloadRequested
        {
            // Download, upload, firmware update and device info all substitute this GUIMaster as
            // sender when raised.
            add
            {
                lock (this)
                {
                    _downloadRequestedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _downloadRequestedEvent -= value;
                }
            }

        }

        /// <summary>
        /// Emitted when UpdateFirmware has been pressed.
        /// </summary>
        public event GUICommandEventHandler UpdateFirmwareRequested
        {
            // Raised by Controller_UpdateFirmwareRequested; this class keeps no state about an
            // update in progress.
            add
            {
                lock (this)
                {
                    _updateFirmwareRequestedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _updateFirmwareRequestedEvent -= value;
                }
            }

        }


        /// <summary>
        /// Emitted when Device info has been pressed.
        /// </summary>
        public event GUICommandEventHandler DeviceInfoRequested
        {
            // Raised with this instance as sender and the controller's payload by
            // Controller_DeviceInfoRequested.
            add
            {
                lock (this)
                {
                    _deviceInfoRequestedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _deviceInfoRequestedEvent -= value;
                }
            }

        }

        /// <summary>
        ///  Emitted when Import a configutation has been pressed.
        /// </summary>
        public event GUICommandEventHandler ImportRequested
        {
            // Stores into _importUserConfigurationRequested, the field whose name differs from
            // this event's.
            add
            {
                lock (this)
                {
                    _importUserConfigurationRequested += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _importUserConfigurationRequested -= value;
                }
            }

        }

        /// <summary>
        /// Emitted when  Stored configuration print has been pressed.
        /// </summary>
        public event GUICommandEventHandler PrintToFileRequested
        {
            // Raised by Controller_PrintToFileRequested with this instance as sender.
            add
            {
                lock (this)
                {
                    _printToFileRequestedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _printToFileRequestedEvent -= value;
                }
            }

        }

        /// <summary>
        /// Emitted when begin monitoring has been pressed
        /// </summary>
        public event GUICommandEventHandler BeginMonitoringRequested
        {
            // BeginMonitoringRequested and StopMonitoringRequested are separate events. This class
            // does not track whether monitoring is running, so either can be raised in any order.
            add
            {
                lock (this)
                {
                    _beginMonitoringRequestedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _beginMonitoringRequestedEvent -= value;
                }
            }

        }

        /// <summary>
        /// Emitted when stop monitoring has been pressed
        /// </summary>
        public event GUICommandEventHandler StopMonitoringRequested
        {
            add
            {
                lock (this)
                {
                    _stopMonitoringRequestedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _stopMonitoringRequestedEvent -= value;
                }
            }

        }

        /// <summary>
        /// Emitted when Change Device has been pressed. The selection of the device is requested
        /// </summary>
        public event GUICommandEventHandler ChangeDeviceRequested
        {
            // Raised with this GUIMaster as sender whenever the controller requests a change of
            // device.
            add
            {
                lock (this)
                {
                    _changeDeviceRequestedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _changeDeviceRequestedEvent -= value;
                }
            }
        }

        /// <summary>
        /// Emitted when the user change nodes visibility in ModBus Settings
        /// </summary>
        public event GUIModBasNodesVisibilityEventHandler ModBasNodesVisibilityChanged
        {
            // The GenericTreeItem list reaches subscribers as the same reference the controller
            // passed, so changes a subscriber makes to it are seen by every holder of that list.
            add
            {
                lock (this)
                {
                    _modBasNodesVisibilityChangedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _modBasNodesVisibilityChangedEvent -= value;
                }
            }
        }

        /// <summary>
        /// Emitted when after the user has changed a language you want to know if tis language allows to continue its work
        /// </summary>
        public event GUIAskUserEventHandler ConfirmLanguageChangedRequested
        {
            // Subscribers answer with a bool. When none is attached,
            // Controller_ConfirmLanguageChangedRequested answers true itself.
            add
            {
                lock (this)
                {
                    _confirmoLanguageChangedRequestedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _confirmoLanguageChangedRequestedEvent -= value;
                }
            }
        }

        /// <summary>
        /// Emitted when CSV export has been pressed and CSV must be exported
        /// </summary>
        public event GUICommandEventHandler CSVExportRequested
        {
            // Raised with this instance as sender by Controller_CSVExportRequested.
            add
            {
                lock (this)
                {
                    _CSVExportRequestedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _CSVExportRequestedEvent -= value;
                }
            }
        }


        /// <summary>
        /// Emitted when TestSelectionAndExecute has been pressed
        /// </summary>
        public event GUICommandEventHandler TestSelectionAndRunSelected
        {
            // Unlike most command events, this one is raised with the controller's own sender
            // rather than this instance.
            add
            {
                lock (this)
                {
                    _testSelectionAndExecutionRequestedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _testSelectionAndExecutionRequestedEvent -= value;
                }
            }
        }


        /// <summary>
        /// Emitted when ActivateLogging has been pressed
        /// </summary>
        public event GUICommandEventHandler ActivateLoggingRequested
        {
            // Raised with the controller's sender unchanged, like the plant and device-list
            // events.
            add
            {
                lock (this)
                {
                    _activateLoggingRequestedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _activateLoggingRequestedEvent -= value;
                }
            }
        }

        /// <summary>
        /// Emitted when InitialMenuMatricial has been pressed
        /// </summary>
        public event GUICommandEventHandler InitialMenuMatricialRequested
        {
            // Raised with the controller's sender unchanged by
            // Controller_InitialMenuMatricialRequested.
            add
            {
                lock (this)
                {
                    _initialMenuMatricialRequestedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _initialMenuMatricialRequestedEvent -= value;
                }
            }
        }

        /// <summary>
        /// Emitted when new plant has been requested.
        /// </summary>
        public event GUICommandEventHandler NewPlantRequested
        {
            // The plant events NewPlantRequested, OpenPlantRequested and SavePlantRequested all
            // pass the controller's sender and payload straight through.
            add
            {
                lock (this)
                {
                    _newPlantRequestedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _newPlantRequestedEvent -= value;
                }
            }
        }

        /// <summary>
        /// Emitted when open plant has been requested.
        /// </summary>
        public event GUICommandEventHandler OpenPlantRequested
        {
            add
            {
                lock (this)
                {
                    _openPlantRequestedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _openPlantRequestedEvent -= value;
                }
            }
        }


        /// <summary>
        /// Emitted when Save plant has been requested.
        /// </summary>
        public event GUICommandEventHandler SavePlantRequested
        {
            add
            {
                lock (this)
                {
                    _savePlantRequestedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _savePlantRequestedEvent -= value;
                }
            }
        }

        /// <summary>
        /// Emitted when Device Configuration has been requested.
        /// </summary>
        public event GUICommandEventHandler ConfigureDeviceRequested
        {
            // Configure, add, remove, export and import device requests are forwarded with the
            // controller's sender, so subscribers must not expect this GUIMaster as sender for
            // them.
            add
            {
                lock (this)
                {
                    _configureDeviceRequestedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _configureDeviceRequestedEvent -= value;
                }
            }
        }


        /// <summary>
        /// Emitted when Add Device has been requested.
        /// </summary>
        public event GUICommandEventHandler AddDeviceRequested
        {
            add
            {
                lock (this)
                {
                    _addDeviceRequestedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _addDeviceRequestedEvent -= value;
                }
            }
        }


        /// <summary>
        /// Emitted when Remove Device has been pressed.
        /// </summary>
        public event GUICommandEventHandler RemoveDeviceRequested
        {
            add
            {
                lock (this)
                {
                    _removeDeviceRequestedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _removeDeviceRequestedEvent -= value;
                }
            }
        }

        /// <summary>
        /// Emitted when Export Device has been pressed.
        /// </summary>
        public event GUICommandEventHandler ExportDeviceRequested
        {
            add
            {
                lock (this)
                {
                    _exportDeviceRequestedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _exportDeviceRequestedEvent -= value;
                }
            }
        }

        /// <summary>
        /// Emitted when Import Device has been pressed.
        /// </summary>
        public event GUICommandEventHandler ImportDeviceRequested
        {
            add
            {
                lock (this)
                {
                    _importDeviceRequestedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _importDeviceRequestedEvent -= value;
                }
            }
        }
        #endregion

        #region Handlers from MainForm controller
        #region | Region 0 - Matricial Menu |

        /// <summary>
        /// Forwards the controller's sender unchanged. The project, monitoring, export, import and
        /// device-info handlers instead substitute this GUIMaster, so a subscriber that compares
        /// sender with this object gets different results depending on the event.
        /// </summary>
        private void Controller_InitialMenuMatricialRequested(object sender, Object param)
        {
            if (_initialMenuMatricialRequestedEvent != null)
            {
                _initialMenuMatricialRequestedEvent(sender, param );
            }
        }
        #endregion

        #region | Region 0_BIS  - Test Selection and execution |
        

        
        private void Controller_TestSelectionAndExecutionRequested(object sender, Object param)
        {
            if (_testSelectionAndExecutionRequestedEvent != null)
            {
                _testSelectionAndExecutionRequestedEvent(sender, param);
            }
        }
        #endregion

        #region | Region 1 - Language change |

        /// <summary>
        /// When a handler is attached, its answer is returned. With none, the controller receives
        /// true, the same answer as a confirming subscriber. With several handlers, only the last
        /// one's result comes back. This handler has no sender parameter, so none is forwarded.
        /// </summary>
        private bool Controller_ConfirmLanguageChangedRequested(object param)
        {
            if (_confirmoLanguageChangedRequestedEvent != null)
            {
                return _confirmoLanguageChangedRequestedEvent(param);
            }
            else
            {
                return true;
            }
        }


        #endregion

        #region | Region 2 - CSV Export |

        /// <summary>
        /// The controller's sender is dropped and this instance is sent instead; the payload is
        /// passed through untouched.
        /// </summary>
        private void Controller_CSVExportRequested(object sender, Object param)
        {
            if (_CSVExportRequestedEvent != null)
            {
                _CSVExportRequestedEvent(this, param);
            }
        }


        #endregion

        #region | Region 3 - Nodes changed in ModBus Settings |

        /// <summary>
        /// The node list is forwarded by reference without copying or filtering; a null list
        /// reaches subscribers as null.
        /// </summary>
        private void Controller_ModBasNodesVisibilityChanged(object sender, List<GenericTreeItem> nodes)
        {
            if (_modBasNodesVisibilityChangedEvent != null)
            {
                _modBasNodesVisibilityChangedEvent(this, nodes);
            }
        }

        #endregion

        #region | Region 4 - Device selection |

        /// <summary>
        /// Sender becomes this instance; the param the controller supplies is not inspected here.
        /// </summary>
        private void Controller_ChangeDeviceRequested(object sender, Object param)
        {
            if (_changeDeviceRequestedEvent != null)
            {
                _changeDeviceRequestedEvent(this, param);
            }
        }

        #endregion

        #region | Region 5 - Start/Stop Monitoring |

        /// <summary>
        /// Forwarded even if no begin request came first, since no monitoring state is kept here.
        /// </summary>
        private void Controller_StopMonitoringRequested(object sender, Object param)
        {
            if (_stopMonitoringRequestedEvent != null)
            {
                _stopMonitoringRequestedEvent(this, param);
            }
        }

        /// <summary>
        /// Raised with this instance as sender; any start-up work is left to the subscriber.
        /// </summary>
        private void Controller_BeginMonitoringRequested(object sender, Object param)
        {
            if (_beginMonitoringRequestedEvent != null)
            {
                _beginMonitoringRequestedEvent(this, param);
            }
        }
        #endregion

        #region | Region 6 - Print to file |

        /// <summary>
        /// Forwards print-to-file requests with this instance as sender.
        /// </summary>
        private void Controller_PrintToFileRequested(object sender, Object param)
        {
            if (_printToFileRequestedEvent != null)
            {
                _printToFileRequestedEvent(this, param);
            }
        }

        #endregion

        #region | Region 7 - Import |

        /// <summary>
        /// Raises ImportRequested through its differently named backing field
        /// _importUserConfigurationRequested.
        /// </summary>
        private void Controller_ImportRequested(object sender, Object param)
        {
            if (_importUserConfigurationRequested != null)
            {
                _importUserConfigurationRequested(this, param);
            }
        }

        #endregion

        #region | Region 8 - Manage devices |

        /// <summary>
        /// Device info, firmware update, download and upload share this forwarding shape: null
        /// check, then raise with this instance and the unchanged param.
        /// </summary>
        private void Controller_DeviceInfoRequested(object sender, Object param)
        {
            if (_deviceInfoRequestedEvent != null)
            {
                _deviceInfoRequestedEvent(this, param);
            }

        }

        private void Controller_UpdateFirmwareRequested(object sender, Object param)
        {
            if (_updateFirmwareRequestedEvent != null)
            {
                _updateFirmwareRequestedEvent(this, param);
            }

        }

        private void Controller_DownloadRequested(object sender, Object param)
        {
            if (_downloadRequestedEvent != null)
            {
                _downloadRequestedEvent(this, param);
            }

        }

        /// <summary>
        /// Reads _uploadRequesteEvent, the backing field of UploadRequested.
        /// </summary>
        private void Controller_UploadRequested(object sender, Object param)
        {
            if (_uploadRequesteEvent != null)
            {
                _uploadRequesteEvent(this, param);
            }

        }

        #endregion

        #region | Region 9 - Project Management |

        /// <summary>
        /// Application info requests are forwarded with this instance as sender even though they
        /// sit among the project commands.
        /// </summary>
        private void Controller_AppInfoRequested(object sender, Object param)
        {
            if (_appInfoRequestedEvent != null)
            {
                _appInfoRequestedEvent(this, param);
            }
            
        }

        /// <summary>
        /// Save requests are forwarded without checking project status or validity; any such check
        /// is left to the subscriber.
        /// </summary>
        private void Controller_SaveProjectRequested(object sender, Object param)
        {
            if(_saveProjectEvent != null)
            {
                _saveProjectEvent(this, param );
            }
            
        }

        /// <summary>
        /// Raised with this instance as sender; no project state is reset here.
        /// </summary>
        private void Controller_NewProjectRequested(object sender, Object param)
        {
            if (_newProjectRequestedEvent != null)
            {
                _newProjectRequestedEvent(this, param);
            }
        }
        /// <summary>
        /// Handler to manage user request to open a project.
        /// </summary>
        /// <param name="sender">Ohject requesting to load a project</param>
        private void Controller_OpenProjectRequested(object sender, Object param)
        {
            // The param is forwarded as received, so any file choice or project reference it
            // carries is interpreted only by the subscriber.
            if (_openProjectRequestedEvent != null)
            {
                _openProjectRequestedEvent(this, param);
            }
        }


        #endregion

        #region | Region 10 - Change Language |

        /// <summary>
        /// Returns true when nobody listens; otherwise it returns the last attached handler's
        /// result. For example, a single subscriber that returns false for a given language code
        /// makes this method return false to the controller.
        /// </summary>
        private bool Controller_LanguageChanged(object sender, string languageCode)
        {
            if (_languageChangedEvent != null)
            {
                return _languageChangedEvent(this, languageCode);
            }

            return true;
        }

        #endregion

        #region | Region 11 - Main form closing requested |
        /// <summary>
        /// The isSaveRequested flag is passed on unchanged with this instance as sender. Handlers
        /// stay attached after the form closes until Dispose is called.
        /// </summary>
        private void Controller_MainFormClosed(object sender, bool isSaveRequested)
        {
            if (_GUIClosedEvent != null)
            {
                _GUIClosedEvent(this, isSaveRequested);
            }
        }
        #endregion

        #region | Region 12 - Save Plant requested |
        /// <summary>
        /// The plant handlers from here on forward the controller's sender rather than this
        /// instance.
        /// </summary>
        private void Controller_SavePlantRequested(object sender, Object param)
        {
            if (_savePlantRequestedEvent != null)
            {
                _savePlantRequestedEvent(sender, param);
            }
        }
        #endregion

        #region | Region 13 - Open Plant requested |
        /// <summary>
        /// Passes sender and param through unchanged, like the other plant handlers.
        /// </summary>
        private void Controller_OpenPlantRequested(object sender, Object param)
        {
            if (_openPlantRequestedEvent != null)
            {
                _openPlantRequestedEvent(sender, param);
            }
        }
        #endregion

        #region | Region 14 - New Plant requested |
        /// <summary>
        /// Passes sender and param through unchanged; no plant state is created here.
        /// </summary>
        private void Controller_NewPlantRequested(object sender, Object param)
        {
            if (_newPlantRequestedEvent != null)
            {
                _newPlantRequestedEvent(sender, param);
            }
        }
        #endregion

        #region | Region 15 - Device Configuration requested |
        /// <summary>
        /// Device-list handlers from here on keep the controller's sender, unlike the Manage
        /// devices group above.
        /// </summary>
        private void Controller_ConfigureDeviceRequested(object sender, Object param)
        {
            if (_configureDeviceRequestedEvent != null)
            {
                _configureDeviceRequestedEvent(sender, param);
            }
        }
        #endregion

        #region | Region 16 - Add Device requested |
        /// <summary>
        /// Forwards the add request unchanged; which device is added is decided only by the
        /// subscriber.
        /// </summary>
        private void Controller_AddDeviceRequested(object sender, Object param)
        {
            if (_addDeviceRequestedEvent != null)
            {
                _addDeviceRequestedEvent(sender, param);
            }
        }
        #endregion

        #region | Region 17 - Remove Device requested |
        /// <summary>
        /// Forwards the remove request with the original sender; no confirmation is asked here.
        /// </summary>
        private void Controller_RemoveDeviceRequested(object sender, Object param)
        {
            if (_removeDeviceRequestedEvent != null)
            {
                _removeDeviceRequestedEvent(sender, param);
            }
        }
        #endregion

        #region | Region 18 - Export Device requested |
        /// <summary>
        /// Forwards the export request with the original sender and payload.
        /// </summary>
        private void Controller_ExportDeviceRequested(object sender, Object param)
        {
            if (_exportDeviceRequestedEvent != null)
            {
                _exportDeviceRequestedEvent(sender, param);
            }
        }
        #endregion

        #region | Region 19 - Import Device requested |
        /// <summary>
        /// Forwards the import request with the original sender; this is separate from
        /// ImportRequested, which uses this instance as sender.
        /// </summary>
        private void Controller_ImportDeviceRequested(object sender, Object param)
        {
            if (_importDeviceRequestedEvent != null)
            {
                _importDeviceRequestedEvent(sender, param);
            }
        }

        #endregion
        
        #region | ActivateLog |
        /// <summary>
        /// Forwarded with the controller's sender; no logging state is changed here.
        /// </summary>
        private void Controller_ActivateLoggingRequested(object sender, Object param)
        {
            if (_activateLoggingRequestedEvent != null)
            {
                _activateLoggingRequestedEvent(sender, param);
            }
        }
        #endregion
        #endregion

        #region Public methods

        public override void ChangeLanguage(string languageCode, TxtResourceManager newMasterRes)
        {
        }

       
        #endregion

        
        #region | Projects and app management methods |
        /// <summary>
        /// Shows the main form first, then applies the validator visibility and menu items held in
        /// GenericUtilities, which the constructor handed to InitApplication.
        /// </summary>
        public void Show()
        {
            AppHelper.AppMainForm.Show();
            AppHelper.AppMainForm.SetValidatorVisibility(GenericUtilities.IsValidatorVisible);
            AppHelper.AppMainForm.SetMenuItemVisibility(GenericUtilities.MenuItems);
        }
        #endregion

        #region | Controller methods |

        /// <summary>
        /// The controller methods below are thin pass-throughs that add no checks or state of their
        /// own.
        /// </summary>
        public void  SetProjectStatus(ProjectStatus projectStatus)
        {
            AppHelper.Controller.SetProjectStatus(projectStatus);
        }

        public void SetProjectValidity(bool isProjectValid)
        {
            AppHelper.Controller.SetProjectValidity(isProjectValid);
        }

        public void SetFileName(string fileName)
        {
            AppHelper.Controller.SetFileName(fileName);
        }

        public void StartRotatingBar()
        {
            AppHelper.Controller.StartRotatingBar();
        }

        public void StopRotatingBar()
        {
            AppHelper.Controller.StopRotatingBar();
        }

        /// <summary>
        /// The progress methods are internal and meant to be used as a sequence: start with the
        /// maximum, report values, then stop. This class does not keep the range, so how prgValue
        /// relates to prgMaxValue is left entirely to the controller.
        /// </summary>
        internal void StartProgressBarWait(int prgMaxValue)
        {
            AppHelper.Controller.StartProgressWait(prgMaxValue);
        }

        internal void StopProgressBarWait()
        {
            AppHelper.Controller.StopProgressWait();
        }

        /// <summary>
        /// Passes the raw value on; no clamping against the maximum happens here.
        /// </summary>
        internal void ReportProgressBar(int prgValue)
        {
            AppHelper.Controller.ReportProgress(prgValue);
        }

        #endregion

        #region | ModBusListNode |

        /// <summary>
        /// The list is handed over by reference, so later changes to it by the caller are visible
        /// to whatever the controller keeps.
        /// </summary>
        public void SetModBusNodeList(List<GenericTreeItem> modBusNodes)
        {
            AppHelper.Controller.SetModBusNodeList(modBusNodes);
        }

        #endregion


        #region | SDCManagement |
        /// <summary>
        /// Sets the SDC module on the controller after construction; the module given to the
        /// constructor went to InitApplication instead.
        /// </summary>
        public void SetSdcModule(SDCManager sdcModule)
        {
            AppHelper.Controller.SetSdcModule(sdcModule);
        }
        #endregion

        #region | TestSelectionAndExecution |
        /// <summary>
        /// Passes the protocol manager and the test set straight to the controller; the type is
        /// written with its full namespace.
        /// </summary>
        public void SelectAndExecuteTests(ProtocolManager protocolManager, CalraVia.Protocol.ProtocolManager.Model.Tests.Tests tests)
        {
            AppHelper.Controller.SelectAndExecuteTests(protocolManager,tests);
        }
        #endregion


        #region | Command Status |

        /// <summary>
        /// Takes no argument; the controller derives the command states from its own data.
        /// </summary>
        public void SetCommandStatus()
        {
            AppHelper.Controller.SetCommandStatus();
        }
        #endregion



        /// <summary>
        /// Returns the main form held by AppHelper, the same object that Show displays.
        /// </summary>
        public CalraVia.GUIMasterCommon.MainForm GetGuiMasterForm()
        {
            return AppHelper.AppMainForm;
        }


        /// <summary>
        /// Only detaches the controller subscriptions. Subscribers to this class's public events
        /// remain attached, and the static settings made in the constructor stay in place.
        /// </summary>
        public void Dispose()
        {
            UnassignEventHandlers();
            
        }

        #region | Set SDC visible |
        /// <summary>
        /// Passes the request straight to the controller without checking the SDC module.
        /// </summary>
        public void SetSDCVisible()
        {
            AppHelper.Controller.SetSDCVisible();
        }
        #endregion

        /// <summary>
        /// The mode is passed to the controller unchanged; nothing is mapped or validated here.
        /// </summary>
        public void EnablePlantMenu(DeviceSelectionMode deviceSelectionMode)
        {
            AppHelper.Controller.EnablePlantMenu(deviceSelectionMode);
        }

        /// <summary>
        /// Calls the main form directly rather than the controller, passing the menu item set from
        /// GenericUtilities together with the hide flag.
        /// </summary>
        public void HidePlantManagerMenu(bool hide)
        {
            AppHelper.AppMainForm.HidePlantManagerMenu(GenericUtilities.MenuItems, hide);
        }

        /// <summary>
        /// Stores the device information on AppAttributes; nothing in this class reads it back.
        /// </summary>
        public void SetDeviceInformations(DeviceInformationBase deviceInformation)
        {
            AppAttributes.DeviceInformations = deviceInformation;
        }

        /// <summary>
        /// Clears the stored device information to null, so code that reads
        /// AppAttributes.DeviceInformations has to handle null after this call.
        /// </summary>
        public void ResetDeviceInformations()
        {
            AppAttributes.DeviceInformations = null;
        }
    }
}
