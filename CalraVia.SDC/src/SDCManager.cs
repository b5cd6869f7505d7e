/*
 * Hosts a step-based panel driven by an XML configuration file: the constructor loads that file
 * once and hands it to a StepManager, which supplies steps, mode, style and event wiring, and to
 * an SDCComponentManager, which supplies component types, while an SDCControlManager holds the
 * visible control. InitComponents must run after construction: it creates each configured control
 * as an SDCComponent through reflection, gives up on steps whose components fail, merges leaf
 * descriptions and builds a single-step, tab or wizard layout. Most public methods then fan a
 * request out to the components of the current step, or to every component implementing a given
 * interface. Components talk to each other through SDCEventRaised: four event names are handled
 * here directly and the rest go to the subscribers the step configuration lists for the publisher.
 * Dispose unhooks every handler and clears the managers, after which the null-guarded methods
 * return early.
 */
using System;
using System.Reflection;
using System.Windows.Forms;
using System.IO;
using System.Xml;
using System.Xml.Schema;
using System.Text;
using System.Collections;
using System.Resources;
using System.Collections.Generic;
using System.ComponentModel;
using System.Xml.Serialization;
using System.Windows;

using CalraVia.SdcComponent;
using CalraVia.GUIMasterCommon;
using CalraVia.GUI.Template.v2;
using CalraVia.GUI.CommonComponents;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Logging;
using CalraVia.Core.Resources;
using CalraVia.Core.Reflection;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.Core.SDCCore;
using CalraVia.SdcComponent.Interfaces;
using CalraVia.SDC.Model;
using CalraVia.SDC.Gui;
using CalraVia.SDC.Manager;
using CalraVia.SDC.Localization;
using CalraVia.SDC.Utility;

namespace CalraVia.SDC
{
	/// <summary>
	/// Coordinates the step, component, control and navigation managers and turns their events into
	/// the public events below.
	/// </summary>
	public class SDCManager : GUIMasterModule
	{
		#region variables
		/// <summary>
		/// Set to null by Dispose; StopComponents, StartComponents, StartWait and EndWait check for
		/// that before reading CurrentStep.
		/// </summary>
		private StepManager _stepManager;
		private SDCComponentManager _componentManager;
		/// <summary>
		/// Taken from the StepManager's reading of the configuration and passed to the SDCControl
		/// when it is built.
		/// </summary>
		private readonly SDCMode _sdcMode;
		private SDCControlManager _controlManager;
		/// <summary>
		/// Stays null until InitComponents builds a tab or wizard layout, and also stays null for
		/// the single-step style, so each use outside those layouts is null-checked.
		/// </summary>
		private NavigationManager _navigationManager;
		/// <summary>
		/// Built with Path.Combine, so an absolute configuration path given to the constructor
		/// replaces the base path instead of being appended to it.
		/// </summary>
		private readonly string _xmlSDCPath;
		#endregion

		/// <summary>
		///  key = description mapping with leaves
		///  value = arraylist which will contail all description of that arraylist
		/// </summary>
		private Hashtable _htLeafDescription;
		private string _langCode;
		private readonly bool _textId;
		private readonly int _logLevel;
		private readonly string _brand;
		private readonly string _applicationName;
		private readonly string _basePath;
		private readonly string _mhzPath;
		private readonly string _tmpMhzPath;
		private readonly string _workingFolder;
		private readonly Logger _myLogger;

		#region events
		/// <summary>
		/// When nothing subscribes to this event, CollectExceptions throws instead of forwarding.
		/// </summary>
		public override event ErrorCollectedEventHandler ErrorCollected;
		/// <summary>
		/// Asked before a page change; with no subscriber the change goes ahead.
		/// </summary>
		public event TrySaveRequiredEventHandler TrySavingRequired;
		public event GetDataForControlEventHandler GetDataForControlEvent;
		public event ProjectModifiedEventHandler ProjectModified;
		public event EventHandler SdcClosed;
		public event EventHandler SdcMinimized;
		#endregion

		/// <summary>
		/// Returns null once Dispose has cleared the control manager.
		/// </summary>
		public CalraVia.SDC.Gui.SDCControl Sdc
		{
			get
			{
				if (_controlManager != null)
					return _controlManager.Sdc;
				else
					return null;
			}
		}

		internal XmlDocument PlantXml { get; set; }

		/// <summary>
		/// Pushed to each ILocalizable component just before its Init; SetLocalizationStrings also
		/// pushes it to components that already exist, so it may be set before or after
		/// InitComponents.
		/// </summary>
		public List<string> LocalizationStrings { get; set; }

		/// <summary>
		/// The theme parser and Localize resources are static and shared, so building another
		/// SDCManager replaces them for every instance.
		/// </summary>
		public SDCManager(BTThemeParser themeParser, string brand, string applicationName, string basePath, string workingFolder, TxtResourceManager rm, string xmlSDCPath, string langCode, bool textId, int logLevel, Logger logger) : base()
		{
			SDCUtility.TP = themeParser;
			_myLogger = logger;
			_langCode = langCode;
			_brand = brand;
			_textId = textId;
			_logLevel = logLevel;
			_applicationName = applicationName;
			_basePath = basePath;
			_workingFolder = workingFolder;
			LocalizationStrings = null;
			PlantXml = null;
			// Localization is set up before the file check so the missing-file message below can
			// be looked up.
			Localize.Master = rm;
			Localize.SdcResourceManager = SDCUtility.GetResourceManager(langCode);
			_xmlSDCPath = Path.Combine(_basePath, xmlSDCPath);
			if (!File.Exists(_xmlSDCPath))
				throw new BTException(String.Format(Localize.GetString("err.confFileNotFound"), _xmlSDCPath));
			
			// One parsed document feeds both the step manager and the component manager, so both
			// read the same configuration.
			XmlDocument doc = new XmlDocument();
			doc.Load(_xmlSDCPath);
			_stepManager = new StepManager(doc);
			_sdcMode = _stepManager.SdcMode;
			_controlManager = new SDCControlManager(new SDCControl(_sdcMode));
			_componentManager = new SDCComponentManager(doc);
			// Handlers are attached last, once all three managers exist.
			AssignEventHandlerToStepManager();
			AssignEventHandlerToComponentManager();
			AssignEventHandlerToControlManager();
		}

		/// <summary>
		/// Creates the components first, because a component that fails to load marks its step not
		/// valid and this changes what GetValidSteps returns in the check below. If no valid step
		/// is left, a BTException is thrown and no layout is built.
		/// </summary>
		public void InitComponents()
		{
			InitAllSDCControls(_stepManager.GetAllControls());
			if (_stepManager.GetValidSteps().Count == 0)
			{
				throw new BTException(Localize.GetString("err.noValidStep"));
			}
			else
			{
				_htLeafDescription = new Hashtable();
				// For each remaining step, the step's data exchange runs and its leaf descriptions
				// are merged into one table, which GetLeafDescriptionMapping later returns.
				foreach (Step step in _stepManager.GetValidSteps())
				{
					_componentManager.DoDataExchange(step.Id);
					_htLeafDescription = SDCUtility.MergeLeafDescriptionHashtable(_htLeafDescription, _componentManager.GetLeafDescriptionsByStep(step.Id));
				}
			}
			// The layout is built from valid steps only, so it must come after the steps were
			// filtered above.
			SetSDCLayout();
		}

		private void InitAllSDCControls(IEnumerable<SDCControlModel> controlList)
		{
			foreach (SDCControlModel control in controlList)
				InitSDCControl(control);
		}

		/// <summary>
		/// Controls that belong to a step already marked not valid are skipped without creating
		/// anything.
		/// </summary>
		private void InitSDCControl(SDCControlModel ctrl)
		{
			Step step = _stepManager.GetStep(ctrl.StepId);
			if (!step.Valid)
				return;
			SDCComponent _currentComponent;
			try
			{
				_currentComponent = CreateSDCComponent(ctrl);
			}
			catch (Exception ex)
			{
				ShowWarning(ex.Message);
				_myLogger.Log(ex.Message);
				_stepManager.SetStepNotValid(ctrl.StepId);
				return;
			}

			// Registered with the component manager and given its id and step before Init, so Init
			// runs on a fully tagged component.
			_componentManager.Add(_currentComponent);
			ctrl.ComponentId = _currentComponent.Id;
			_currentComponent.StepId = ctrl.StepId;

			if (_currentComponent is ILocalizable && LocalizationStrings != null)
				((_currentComponent as ILocalizable)).SetLocalizationString(LocalizationStrings);
			_currentComponent.Init();
		}

		// The WPF message box in a method of its own: it is compiled only when shown (WPF is not there under Mono)
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void ShowWarning(string message)
		{
			System.Windows.MessageBox.Show(message, _applicationName, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning);
		}

		/// <summary>
		/// Stores the strings for components created later and applies them right away to every
		/// localizable component that already exists.
		/// </summary>
		public void SetLocalizationStrings(List<string> locStrings)
		{
			LocalizationStrings = locStrings;
			_componentManager.GetAllLocalizableSDCComponents().ForEach(component =>
			{
				component.SetLocalizationString(LocalizationStrings);
			});
		}

		/// <summary>
		/// Only the current step's components are redrawn; components of other steps are left as
		/// they are.
		/// </summary>
		public void ReDraw()
		{
			int stepId = _stepManager.CurrentStep.Id;
			List<SDCComponent> components = _componentManager.GetAllSDCComponentsByStep(stepId);
			components.ForEach(mgr => mgr.Redraw());
		}

		/// <summary>
		/// Stops the components of the step being left before the step changes, and starts those of
		/// the new step after it, so only one step's start/stop components run at a time.
		/// </summary>
		public void GoToStep(int index)
		{
			StopComponents();
			_stepManager.GoToStep(index);
			StartComponents();
			int stepId = _stepManager.CurrentStep.Id;
			List<SDCComponent> components = _componentManager.GetAllSDCComponentsByStep(stepId);
			bool haveBTGUIButton = false;
			// Draws every component of the new step and notes whether any of them implements
			// IBTGuiButton, which decides whether the inner command buttons are shown.
			foreach (SDCComponent component in components)
			{
				if (component is IBTGuiButton)
					haveBTGUIButton = true;
				component.Draw();
			}
			if (_navigationManager != null)
			{
				//Show the right innerCommandsButtons
				_navigationManager.SetBTGUIButtonsVisibility(haveBTGUIButton);
				//Select the right page on the class
				_navigationManager.SetActualStep(index);
				//Refresh the navigation buttons
				_navigationManager.UpdateNavigationButtons();
			}
			// The step's control is placed in the layout only after its components have been
			// drawn.
			_controlManager.AddControlStepToLayout(_stepManager.CurrentStep, _componentManager);
			
		}

		/// <summary>
		/// Only the tab and wizard styles create a navigation manager; with SingleStep it stays
		/// null.
		/// </summary>
		private void SetSDCLayout()
		{
			switch (_stepManager.Style)
			{
				case SDCStyle.SingleStep:
					_controlManager.SetSingleStepLayout();
					break;
				case SDCStyle.Tab:
					SetTabLayout();
					break;
				case SDCStyle.Wizard:
					SetWizardLayout();
					break;
			}
		}

		private void SetTabLayout()
		{
			_navigationManager = new NavigationManager(SDCStyle.Tab, _stepManager.GetValidSteps());
			AssignEventHandlerToNavigationManager();
			_controlManager.SetTabLayout(_navigationManager);
		}

		private void SetWizardLayout()
		{
			_navigationManager = new NavigationManager(SDCStyle.Wizard, _stepManager.GetValidSteps());
			AssignEventHandlerToNavigationManager();
			_controlManager.SetWizardLayout(_navigationManager);
		}

		/// <summary>
		/// Loads the assembly for the control's type, finds its component description by name and
		/// has AssembliesHelper build an instance with the constructor arguments from
		/// CreateSDCConstructorParameters. A BTException from loading is rethrown as it is; any
		/// other failure, or an object that is not an SDCComponent, becomes a BTException built
		/// from the err.InterfaceError resource with the component name.
		/// </summary>
		private SDCComponent CreateSDCComponent(SDCControlModel ctrl)
		{
			_componentManager.LoadAssembly(ctrl.ControlType);
			Model.Component component;
			_componentManager.GetComponentByName(ctrl.ControlType, out component);
			object componentSdc;
			Exception ex;
			bool objLoad = _componentManager.AssembliesHelper.LoadComponent(component.Name, component.NameSpace, CreateSDCConstructorParameters(ctrl), out componentSdc, out ex);
			if (!objLoad)
			{
				if (ex != null && ex is BTException)
					throw ex;
				else
					throw new BTException(String.Format(Localize.GetString("err.InterfaceError"), component.Name));
			}

			if (!(componentSdc is SDCComponent))
			{
				throw new BTException(String.Format(Localize.GetString("err.InterfaceError"), component.Name));
			}
			else
			{
				_myLogger.Log(String.Format(Localize.GetString("err.LoadCorrectlyDone"), component.Name));
			}
			SDCComponent _currentComponent = (SDCComponent)componentSdc;
			_currentComponent.Id = ctrl.Id;
			_currentComponent.StepId = ctrl.StepId;
			// Applied after the constructor, so these values are not yet set while the component's
			// constructor runs.
			SetCustomProperties(_currentComponent, component);
			return _currentComponent;
		}

		/// <summary>
		/// Sets, by reflection, each property named in the component description to the value
		/// picked by GetCustomPropertyValue.
		/// </summary>
		private void SetCustomProperties(object obj, CalraVia.SDC.Model.Component c)
		{
			c.Properties.ForEach(property => SetCustomProperty(obj, property));
        }

		private void SetCustomProperty(object obj, string property)
		{
			ReflectionHelper.SetProperty(obj, property, GetCustomPropertyValue(property));
		}

		/// <summary>
		/// Maps a configured property name to a value held by this manager or by AppFolderManager;
		/// for example "Brand" yields the brand given to the constructor. A name not listed here
		/// yields null, and that null is still passed to ReflectionHelper.SetProperty.
		/// </summary>
		private object GetCustomPropertyValue(string propertyName)
		{
			switch (propertyName)
			{
				case "TmpMhzPath":
					return _tmpMhzPath;
				case "MhzPath":
					return _mhzPath;
				case "SkinRepoFolder":
					return AppFolderManager.GetFolder(FolderTypes.SkinRepo);
				case "SkinContentFolder":
					return AppFolderManager.GetFolder(FolderTypes.UserThemes);
				case "TmpFolder":
					return AppFolderManager.GetFolder(FolderTypes.Tmp);
				case "DebugMode":
					return GlobalProperties.GetDebugMode();
				case "MyDocumentFolder":
					return AppFolderManager.MyDocumentsFolder;
				case "Brand":
					return _brand;
			}
			return null;
		}

		/// <summary>
		/// The order of these nine values must match the constructor of every component type, since
		/// they are passed as a positional argument array.
		/// </summary>
		private object[] CreateSDCConstructorParameters(SDCControlModel ctrl)
		{
			return new object[] { this._applicationName, ctrl.Configuration, this._langCode, this._basePath, this._workingFolder, this._textId, SDCUtility.TP, this._myLogger, Localize.Master };
		}

		/// <summary>
		/// Returns the table filled by InitComponents; before that call it is null.
		/// </summary>
		public Hashtable GetLeafDescriptionMapping()
		{
			return _htLeafDescription;
		}

		public void ResetNodeStyleToDefault()
		{
			_componentManager.GetIStyleByStep(_stepManager.CurrentStep.Id).ForEach(istyle => istyle.ResetStyleToDefault());
		}

		/// <summary>
		/// Only components that report running are stopped, so calling this twice does no harm to
		/// those components.
		/// </summary>
		public void StopComponents()
		{
			if (_stepManager != null && _componentManager != null)
			{
				int stepId = _stepManager.CurrentStep.Id;
				_componentManager.GetAllStartStopComponentsByStep(stepId).ForEach(mgr =>
				{
					if (mgr.IsRunning())
						mgr.Stop();
				});
			}
		}

		/// <summary>
		/// Sent to all components, not only those of the current step.
		/// </summary>
		public void SetMhzFileName(string mhzFileName)
		{
			_componentManager.GetAllSDCComponents().ForEach(comp => comp.SetMHZFile(mhzFileName));
		}

		public void SetWorkingFolder(string workingFolder)
		{
			_componentManager.GetAllSDCComponents().ForEach(comp => comp.SetWorkingFolder(workingFolder));
		}

		/// <summary>
		/// Only components that are not already running are started.
		/// </summary>
		public void StartComponents()
		{
			if (_stepManager != null && _componentManager != null)
			{
				int stepId = _stepManager.CurrentStep.Id;
				_componentManager.GetAllStartStopComponentsByStep(stepId).ForEach(mgr =>
				{
					if (!mgr.IsRunning())
						mgr.Start();
				});
			}
		}

		public void ProjectSaved()
		{
		}

		/// <summary>
		/// Each CSV exporter of the current step receives the same default path.
		/// </summary>
		public void ExportCSV(string defaultPath)
		{
			int stepId = _stepManager.CurrentStep.Id;
			_componentManager.GetICSVExportsByStep(stepId).ForEach(csvExporter => csvExporter.ExportCSV(defaultPath));
		}

		/// <summary>
		/// Every updatable component receives the values, with a flag telling whether it belongs to
		/// the current step, so components of hidden steps can treat the update differently.
		/// </summary>
		public void UpdateValues(Hashtable htValues)
		{
			_componentManager.GetAllUpdatableSDCComponents().ForEach(mgr =>
			{
				bool stepManage = _componentManager.IsComponentInStep(mgr, _stepManager.CurrentStep.Id);
				((mgr as IUpdatable)).Update(htValues, stepManage);
			});
		}

		/// <summary>
		/// Collects the result of each project-managing component and leaves out the null ones; the
		/// list is empty when no component reports an error.
		/// </summary>
		public List<ProjectValidity> GetCustomErrors()
		{
			List<ProjectValidity> prjValList = new List<ProjectValidity>();
			IEnumerable<IManageProject> list = _componentManager.GetAllComponentThatManageProject();
			foreach (var mgr in list)
			{
				ProjectValidity prjVal = mgr.GetCustomErrors();
				if (prjVal != null)
					prjValList.Add(prjVal);
			}
			return prjValList;
		}

		/// <summary>
		/// Looks for the handling component in the current step first; if none is found there, it
		/// finds the step that handles the item and navigates there, and returns quietly if no step
		/// handles it.
		/// </summary>
		public void ValidityItemDoubleClick(ValidityItem item)
		{
			object objectInvolved;
			SDCComponent mgrError;
			int stepId = _stepManager.CurrentStep.Id;
			bool stepManage = _componentManager.DoesStepManageValidityItem(stepId, item, out objectInvolved, out mgrError);
			if (!stepManage)
			{
				int stepThatManages;
				if (!_componentManager.GetStepThatManageValdityItem(item, out stepThatManages, out objectInvolved, out mgrError))
					return;
				int newStepIndex = _stepManager.GetStepIndexFromStepId(stepThatManages);
				_navigationManager.GoToStep(newStepIndex);
			}
			// The component that owns the item works out the object matching the double-clicked
			// item; if it is linked to another component, that object becomes the linked
			// component's selection.
			if (mgrError is IManageValidationResult)
			{
				object linkedComponentObject = (mgrError as IManageValidationResult).ValidityItemDoubleClicked(item);
				if (mgrError is ILinkable)
				{
					ILinkable mgrWithLinkedObject = (mgrError as ILinkable);
					SDCComponent linkedComponent;
					if (mgrWithLinkedObject.GetLinkedComponentId() != null)
					{
						linkedComponent = _componentManager.GetComponent(mgrWithLinkedObject.GetLinkedComponentId().Value);
						if (linkedComponent is ILinkable)
							(linkedComponent as ILinkable).SetSelectedObject(linkedComponentObject);
					}
				}
			}
		}

		/// <summary>
		/// With several subscribers, only the last one's return value counts, as with any multicast
		/// delegate.
		/// </summary>
		private bool TrySavingProject()
		{
			if (TrySavingRequired == null)
				return true;
			return TrySavingRequired();
		}

		/// <summary>
		/// With managerNotInvolved set, the component whose Id matches it is skipped, and managers
		/// that are not SDCComponents are skipped too; for example 5 sends the XML to every
		/// SDCComponent manager except the one with Id 5.
		/// </summary>
		private void SetProjectXml(XmlDocument prj, int? managerNotInvolved, SetProjectXmlAction action)
		{
			List<IManageProject> managersList = _componentManager.GetAllComponentThatManageProject();
			if (managersList == null || managersList.Count == 0)
				return;
			managersList.ForEach((mgr) =>
			{
				if (managerNotInvolved != null)
				{
					if (mgr is SDCComponent && managerNotInvolved.Value != (mgr as SDCComponent).Id)
						mgr.SetProjectXml(prj, action);
				}
				else
					mgr.SetProjectXml(prj, action);
			});
		}

		public void SetProjectXml(XmlDocument prj, SetProjectXmlAction action)
		{
			SetProjectXml(prj, null, action);
		}

		public void SetProjectXml(XmlDocument prj, int managerNotInvolved, SetProjectXmlAction action)
		{
			SetProjectXml(prj, (int?)managerNotInvolved, action);
		}

		/// <summary>
		/// Forwards the address to every component returned by GetAllBabelFishManagers, whatever
		/// step it is in.
		/// </summary>
		public void Set61KOSysAddress(string sysAddress)
		{
			_componentManager.GetAllBabelFishManagers().ForEach(bm => bm.Set61KOSysAddress(sysAddress));
		}

		public void Reset61KOSysAddress()
		{
			_componentManager.GetAllBabelFishManagers().ForEach(bm => bm.Reset61KOSysAddress());
		}

		/// <summary>
		/// Only the waiting components of the current step are affected; EndWait undoes this for
		/// the same step.
		/// </summary>
		public void StartWait()
		{
			if (_componentManager == null || _stepManager == null)
				return;
			int currentStepId = _stepManager.CurrentStep.Id;
			_componentManager.GetAllWaitingComponentsByStep(currentStepId).ForEach(p => p.StartWait());
			
		}

		public void Show()
		{
			_controlManager.Show();
		}

		public void Hide()
		{
			_controlManager.Hide();
		}

		public void EndWait()
		{
			if (_componentManager == null || _stepManager == null)
				return;
			int currentStepId = _stepManager.CurrentStep.Id;
			_componentManager.GetAllWaitingComponentsByStep(currentStepId).ForEach(p => p.StopWait());
		}
		
		/// <summary>
		/// The theme is re-applied only when right-to-left changes. For example, going from "en" to
		/// "ar" gives oldRtl false and rtl true, so RightToLeft is set and the theme is re-applied;
		/// with no previous language, oldRtl equals rtl and nothing is re-applied.
		/// </summary>
		public override void ChangeLanguage(string langCode, TxtResourceManager newMasterRes)
		{
			bool rtl = GetRtl(langCode);
			bool oldRtl = rtl;
			if (_langCode != null)
				oldRtl = GetRtl(_langCode);

			Localize.Master = newMasterRes;
			Localize.SdcResourceManager = SDCUtility.GetResourceManager(langCode);
			_langCode = langCode;

			if (rtl != oldRtl)
			{
				SDCUtility.TP.RightToLeft = rtl;
				SDCUtility.TP.ApplyTheme(_controlManager.Sdc);
			}

			_componentManager.GetAllSDCComponentLanguageChangeable().ForEach(comp => comp.ChangeLanguage(langCode, newMasterRes));
		}

		/// <summary>
		/// Case-insensitive: both "ar" and "AR" give true, and null gives false.
		/// </summary>
		private bool GetRtl(string langCode)
		{
			return (langCode != null && langCode.ToLower().Equals("ar"));
		} 
        
		/// <summary>
		/// Every component that manages validation is told about the result, with true for
		/// components of the current step and false for all others.
		/// </summary>
		public void ProjectValidated(ProjectValidityGroup val)
		{
			int currentStepId = _stepManager.CurrentStep.Id;
			SDCUtility.GetComponentsThatManageValidation(_componentManager.GetAllSDCComponentsByStep(currentStepId)).ForEach(mgr => mgr.ValidationPerformed(val, true));
			SDCUtility.GetComponentsThatManageValidation(_componentManager.GetAllSDCComponentsExceptStep(currentStepId)).ForEach(mgr => mgr.ValidationPerformed(val, false));
		}

		public void SetGuiItemsStatus(List<GUIItemStatus> nodes)
		{
			int currentStepId = _stepManager.CurrentStep.Id;
			List<SDCComponent> filterableComponents = _componentManager.GetAllFilterableSDCComponents();
			//do not call redraw for every filterableComponent because of optimization, only call redraw for components placed in the current step
			List<SDCComponent> componentsToBeRedrawn = new List<SDCComponent>();
			// Filter is the left side of the && check, so it runs on every filterable component;
			// only those that return true and sit in the current step are drawn afterwards.
			filterableComponents.ForEach(component =>
			{
				if (((component as IFilterable)).Filter(nodes) && _componentManager.IsComponentInStep(component, currentStepId))
					componentsToBeRedrawn.Add(component);
			});
			componentsToBeRedrawn.ForEach(c => c.Draw());
		}

		#region eventhandler

		/// <summary>
		/// Removing with a new delegate instance works because delegates built from the same method
		/// and target compare equal.
		/// </summary>
		private void AssignEventHandlerToControlManager()
		{
			_controlManager.SdcClosed += new EventHandler(_controlManager_SdcClosed);
			_controlManager.SdcMinimized += new EventHandler(_controlManager_SdcMinimized);
		}

		private void UnassignEventHandlerToControlManager()
		{
			_controlManager.SdcClosed -= new EventHandler(_controlManager_SdcClosed);
			_controlManager.SdcMinimized -= new EventHandler(_controlManager_SdcMinimized);
		}

		private void AssignEventHandlerToStepManager()
		{
			_stepManager.ErrorCollected += new ErrorCollectedEventHandler(_stepManager_ErrorCollected);
		}

		private void UnassignEventHandlerToStepManager()
		{
			_stepManager.ErrorCollected -= new ErrorCollectedEventHandler(_stepManager_ErrorCollected);
		}

		private void AssignEventHandlerToComponentManager()
		{
			_componentManager.SDCEventRaised += new SDCEventHandler(_componentManager_SDCEventRaised);
		}

		private void UnassignEventHandlerToComponentManager()
		{
			_componentManager.SDCEventRaised -= new SDCEventHandler(_componentManager_SDCEventRaised);
		}

		#region Busevent
		//sub si registra per un evento: nel file di configurazione c'è la registrazione.
		//evento di un control: text changed: si chiama il gestore del bus con text changed + il control che ha gestito l'evento (l'id del control).
		//devo chiamare sub interessati all'evento text changed e con publisher il control che ha raise l'evento ->in stepmanager uno step conosce gli eventi. si chiama i sub.
		//nei subscriber ci sarà: text changed + id control. si eseguirà l'azione.
		private object _componentManager_SDCEventRaised(string eventType, int idPublisher, Dictionary<string, object> parameters)
		{
			bool isStatic;
			object staticEventResult = RunStaticEvents(eventType, parameters, out isStatic);
			if (isStatic)
				return staticEventResult;
			List<Event> events = _stepManager.GetEvents(idPublisher, eventType);
			return RunEvents(events, parameters);
		}

		/// <summary>
		/// Every event runs, but only the result of the last one is returned; for three events, the
		/// third one's return value is passed back to the publisher.
		/// </summary>
		private object RunEvents(List<Event> events, Dictionary<string, object> parameters)
		{
			if (events == null || events.Count == 0)
				return null;
			object rObj = null;
			events.ForEach(ev => rObj = RunEvent(ev, parameters));
			return rObj;
		}

		/// <summary>
		/// Looks up the subscriber by component id and lets it handle the event type with the
		/// publisher's parameters.
		/// </summary>
		private object RunEvent(Event e, Dictionary<string, object> parameters, int subscriberId)
		{
			SDCComponent component = _componentManager.GetComponent(subscriberId);
			return component.ManageEvent(e.EventType, parameters);
		}

		/// <summary>
		/// As in RunEvents, every subscriber is called and only the last subscriber's result is
		/// kept.
		/// </summary>
		private object RunEvent(Event e, Dictionary<string, object> parameters)
		{
			List<int> subcribers = _stepManager.GetSubscribers(e.PublisherId, e.EventType);
			if (subcribers == null)
				return null;
			object rObj = null;
			subcribers.ForEach(subscriber => rObj = RunEvent(e, parameters, subscriber));
			return rObj;
		}

		//Generator events
		private object RunStaticEvents(string idEvent, Dictionary<string, object> parameters, out bool isStatic)
		{
			isStatic = false;
			switch (idEvent)
			{
				case "ButtonsStatusChanged":
					if (_navigationManager != null)
					{
						// The parameters must contain all seven keys, because the Dictionary
						// indexer throws for a missing key; each value must be a bool or null.
						bool? backEnabled = (bool?)parameters["backEnabled"];
						bool? aheadEnabled = (bool?)parameters["aheadEnabled"];
						bool? upEnabled = (bool?)parameters["upEnabled"];
						bool? downEnabled = (bool?)parameters["downEnabled"];
						bool? copyEnabled = (bool?)parameters["copyEnabled"];
						bool? cutEnabled = (bool?)parameters["cutEnabled"];
						bool? pasteEnabled = (bool?)parameters["pasteEnabled"];
						_navigationManager.SetBTGUIButtonsEnabled(backEnabled, aheadEnabled, upEnabled, downEnabled, copyEnabled, cutEnabled, pasteEnabled);
					}
					isStatic = true;
					break;
				case "UpdateRequested":
					isStatic = true;
					if (GetDataForControlEvent != null)
					{
						// This is the only handled event whose result goes back to the publisher;
						// all the others return null.
						return GetDataForControlEvent(parameters["RenderingMode"]);
					}
					break;
				case "ProjectModified":
					if (ProjectModified != null)
					{
						object sender = parameters["sender"];
						// The component id must be stored as a boxed int for this unboxing cast to
						// succeed.
						int componentId = (int)parameters["componentId"];
						XmlDocument projectXml = (XmlDocument)parameters["projectXml"];
						ProjectModified(sender, componentId, projectXml);
					}
					isStatic = true;
					break;
				case "ErrorCollected":
					object sender1 = parameters["sender"];
					Exception ex = (Exception)parameters["exception"];
					CollectExceptions(sender1, ex);
					isStatic = true;
					break;
			}
			return null;
		}
		#endregion

		private void AssignEventHandlerToNavigationManager()
		{
			_navigationManager.PageChanging += new PageChangingEventHandler(_navigationManager_PageChanging);
			_navigationManager.BTNInnerBackClick += new EventHandler(_navigationManager_BTNInnerBackClick);
			_navigationManager.BTNInnerCutClick += new EventHandler(_navigationManager_BTNInnerCutClick);
			_navigationManager.BTNInnerMoveDownClick += new EventHandler(_navigationManager_BTNInnerMoveDownClick);
			_navigationManager.BTNInnerMoveUpClick += new EventHandler(_navigationManager_BTNInnerMoveUpClick);
			_navigationManager.BTNInnerNextClick += new EventHandler(_navigationManager_BTNInnerNextClick);
			_navigationManager.BTNInnerPasteClick += new EventHandler(_navigationManager_BTNInnerPasteClick);
			_navigationManager.BTNInnerCopyClick += new EventHandler(_navigationManager_BTNInnerCopyClick);
		}

		private void UnassignEventHandlerToNavigationManager()
		{
			_navigationManager.PageChanging -= new PageChangingEventHandler(_navigationManager_PageChanging);
			_navigationManager.BTNInnerBackClick -= new EventHandler(_navigationManager_BTNInnerBackClick);
			_navigationManager.BTNInnerCutClick -= new EventHandler(_navigationManager_BTNInnerCutClick);
			_navigationManager.BTNInnerMoveDownClick -= new EventHandler(_navigationManager_BTNInnerMoveDownClick);
			_navigationManager.BTNInnerMoveUpClick -= new EventHandler(_navigationManager_BTNInnerMoveUpClick);
			_navigationManager.BTNInnerNextClick -= new EventHandler(_navigationManager_BTNInnerNextClick);
			_navigationManager.BTNInnerPasteClick -= new EventHandler(_navigationManager_BTNInnerPasteClick);
			_navigationManager.BTNInnerCopyClick -= new EventHandler(_navigationManager_BTNInnerCopyClick);
		}

		/// <summary>
		/// Each inner command button acts only on the IBTGuiButton components of the current step.
		/// </summary>
		void _navigationManager_BTNInnerCopyClick(object sender, EventArgs e)
		{
			_componentManager.GetIBTGUIButtonByStep(_stepManager.CurrentStep.Id).ForEach(btGuiManager => btGuiManager.Copy());
		}

		void _navigationManager_BTNInnerPasteClick(object sender, EventArgs e)
		{
			_componentManager.GetIBTGUIButtonByStep(_stepManager.CurrentStep.Id).ForEach(btGuiManager => btGuiManager.Paste());
		}

		/// <summary>
		/// The inner Next button calls Next, and the inner Back button below calls Prev.
		/// </summary>
		void _navigationManager_BTNInnerNextClick(object sender, EventArgs e)
		{
			_componentManager.GetIBTGUIButtonByStep(_stepManager.CurrentStep.Id).ForEach(btGuiManager => btGuiManager.Next());
		}

		void _navigationManager_BTNInnerMoveUpClick(object sender, EventArgs e)
		{
			_componentManager.GetIBTGUIButtonByStep(_stepManager.CurrentStep.Id).ForEach(btGuiManager => btGuiManager.Up());
		}

		void _navigationManager_BTNInnerMoveDownClick(object sender, EventArgs e)
		{
			_componentManager.GetIBTGUIButtonByStep(_stepManager.CurrentStep.Id).ForEach(btGuiManager => btGuiManager.Down());
		}

		void _navigationManager_BTNInnerCutClick(object sender, EventArgs e)
		{
			_componentManager.GetIBTGUIButtonByStep(_stepManager.CurrentStep.Id).ForEach(btGuiManager => btGuiManager.Cut());
		}

		void _navigationManager_BTNInnerBackClick(object sender, EventArgs e)
		{
			_componentManager.GetIBTGUIButtonByStep(_stepManager.CurrentStep.Id).ForEach(btGuiManager => btGuiManager.Prev());
		}

		/// <summary>
		/// Returns false without changing the step when the save attempt returns false; otherwise
		/// switches to the page and returns true.
		/// </summary>
		private bool _navigationManager_PageChanging(int pageNumber)
		{
			if (!TrySavingProject())
				return false;
			GoToStep(pageNumber);
			return true;
		}

		private void _stepManager_ErrorCollected(object sender, Exception exception)
		{
			CollectExceptions(sender, exception);
		}
		
		/// <summary>
		/// Forwards to ErrorCollected when someone subscribes. Otherwise a BTException is rethrown
		/// as it is, and any other exception is replaced by a BTException built from the
		/// err.UnableInit resource.
		/// </summary>
		private void CollectExceptions(Object sender, Exception exception)
		{
			if (ErrorCollected != null)
				ErrorCollected(sender, exception);
			else
			{
				if (exception is BTException)
					throw exception;
				else
					throw new BTException(Localize.GetString("err.UnableInit"));
			}
		}
		
		/// <summary>
		/// The panel is hidden here before the event is passed on with the original sender and
		/// arguments.
		/// </summary>
		private void _controlManager_SdcClosed(object sender, EventArgs e)
		{
			_controlManager.Hide();
			if (SdcClosed != null)
				SdcClosed(sender, e);
		}

		private void _controlManager_SdcMinimized(object sender, EventArgs e)
		{
			_controlManager.Hide();
			if (SdcMinimized != null)
				SdcMinimized(sender, e);
		}
		#endregion
        
		/// <summary>
		/// Each manager is unhooked before it is disposed and then set to null, so later calls to
		/// the guarded methods return early instead of touching disposed managers.
		/// </summary>
		public void Dispose()
		{
			if (_navigationManager != null)
			{
				UnassignEventHandlerToNavigationManager();
				_navigationManager.Dispose();
				_navigationManager = null;
			}
			if (_controlManager != null)
			{
				UnassignEventHandlerToControlManager();
				_controlManager.Dispose();
				_controlManager = null;
			}
			if (_stepManager != null)
			{
				UnassignEventHandlerToStepManager();
				_stepManager.Dispose();
				_stepManager = null;
			}
			if (_componentManager != null)
			{
				UnassignEventHandlerToComponentManager();
				_componentManager.Dispose();
				_componentManager = null;
			}
		}

		/// <summary>
		/// Every component is told, whatever step it belongs to.
		/// </summary>
		public void ProjectSaving()
		{
			_componentManager.GetAllSDCComponents().ForEach(component => component.ProjectSaving());
		}
	}
}
