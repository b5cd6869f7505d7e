/*
 * Hosts an editor component that loads an XML configuration, builds an entity model from it, and
 * shows each node either in a property grid or, for dynamic nodes, in a tabbed dynamic grid. The
 * constructor sets process-wide static state (language, text ids, theme, resource managers) and
 * loads the configuration file. Init then parses root flags, builds the model, creates both grid
 * managers and subscribes to their events. SetProjectXml loads a project document into the model;
 * after that, edits coming from the grids run formal checks, write values back into the project
 * XML, and are announced through the base RaiseEvent as string-keyed dictionaries. Dispose
 * unsubscribes the handlers before releasing the controls, the model and the images.
 */
using System;
using System.Xml;
using System.Windows.Forms;
using System.Collections.Generic;

using CalraVia.SdcComponent;
using CalraVia.SdcComponent.Interfaces;
using CalraVia.GalviVex.Model;

using CalraVia.Core;
using CalraVia.Core.Resources;
using CalraVia.Core.Logging;
using CalraVia.Core.Exceptions;

using CalraVia.GalviVex.Gui;
using CalraVia.GalviVex.Gui.StaticGrid;
using CalraVia.GalviVex.Parser;
using CalraVia.GalviVex.Events;
using CalraVia.GalviVex.Utility;
using CalraVia.GalviVex.Managers;
using CalraVia.GalviVex.Localization;
using CalraVia.Core.SDCCore;
using CalraVia.GUI.Template.v2;

using CalraVia.Core.Validation;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.GalviVex
{
    /// <summary>
    /// Most interface members delegate to the model or to one of the grid managers, so those must
    /// exist before the interfaces are used; they are created in Init, not in the constructor.
    /// </summary>
    public class GalviVexManager : SDCComponent,
        ILocalizable,
        IFilterable,
        IUpdatable,
        ILanguageChangeable,
        ILinkable,
        IManageProject,
        IWaiting,
        IManageValidationResult,
        IExportCsv,
        IBabelFishManager
    {
        /// <summary>
        /// Used as the prefix of the model instance id handed to PGImagesContainer, e.g.
        /// "GalviVex_123456789".
        /// </summary>
        private const string _componentName = "GalviVex";
        /// <summary>
        /// Name of the configuration attribute that holds the XML file name; the constructor
        /// combines its value with basePath.
        /// </summary>
        private const string confFileAttributeName = "xmlfilename";

        /// <summary>
        /// Id of the node currently drawn. Init fills it from the configuration root, and
        /// ChangeSelectedNode or SetSelectedObject change it later; ChangeSelectedNode calls Equals
        /// on it, so it must be set before a node is selected.
        /// </summary>
        private string _selectedNode;

        /// <summary>
        /// The last parameter edited in the property grid, passed to its Draw. It is cleared when
        /// the node changes, on the public Draw and on Update.
        /// </summary>
        private CalraVia.GalviVex.Model.ModelEntity _selectedEntity;

        /// <summary>
        /// Loaded once in the constructor; Init and InitModel read it again for the root flags and
        /// for the model.
        /// </summary>
        readonly XmlDocument _configurationXml;
        /// <summary>
        /// Project document; null means no project is open. Every write-back checks ExistsProject
        /// first, so edits made without a project stay only in the model.
        /// </summary>
        XmlDocument _projectXml;

        GalviVex.Model.Entities _modelInstance;
        readonly PGImagesContainer _imageContainer;
        DynamicNodeGridManager _dynamicGridManager;
        PropertyGridManager _propertyGridManager;
        EditorScenarioManager _editorScenarioManager;

        /// <summary>
        /// The container returned by TheControl; it stays null until Init has run.
        /// </summary>
        GalviVex.Gui.GalviVex _paramMgrInstance = null;

        /// <summary>
        /// Read from the configuration root in Init and passed on to the model parser.
        /// </summary>
        private bool _linkedToBTTree;

        // localize
        private bool _localizeTag;

        private string _tmpMhzPath;

        /// <summary>
        /// Kept up to date both by the MhzPath setter and by SetMHZFile; only SetMHZFile also
        /// forwards it to the editor scenario manager.
        /// </summary>
        private string _mhzPath;

        private bool _showHelp;

        private bool _canReorderTabs;

        private bool _applyStyle;

        private bool _filterable;

        private bool _updatable;

        private int? _linkedManagerId;

        /// <summary>
        /// May be null; every Log helper below checks it before use.
        /// </summary>
        private readonly Logger _myLogger;
        /// <summary>
        /// Null until SetLocalizationString is called. InitModel hands the current value to the
        /// model constructor, so strings set before Init reach the model from the start.
        /// </summary>
        private List<string> _localizationStrings;

        public string Brand { get; set; }

        /// <summary>
        /// Order matters: root flags are parsed first because _showHelp, _canReorderTabs and
        /// _applyStyle feed the grid manager constructors, and the model is built before
        /// PropertyGridManager because that manager receives it. Handlers are assigned last.
        /// Exceptions are not rethrown; they are logged and reported through CollectException, and
        /// if Init fails midway, the fields after the failing step stay null.
        /// </summary>
        public override void Init()
        {
            try
            {
                bool startFilterableFlag,
                    startUpdatableFlag;

                // The out arguments write straight into the fields, except the two flags that go
                // through their setters.
                XMLParametersParser.InitRootNodeParameters(
                    _configurationXml,
                    out startFilterableFlag,
                    out startUpdatableFlag,
                    out _selectedNode,
                    out _localizeTag,
                    out _linkedToBTTree,
                    out _canReorderTabs,
                    out _showHelp,
                    out _applyStyle);

                SetFilterable(startFilterableFlag);
                SetUpdatable(startUpdatableFlag);

                Log("[GalviVexManager][Init] Dopo XMLParametersParser.InitRootNodeParameters");

                InitModel();

                _paramMgrInstance = new GalviVex.Gui.GalviVex();

                _dynamicGridManager = new DynamicNodeGridManager(_imageContainer, _showHelp, _canReorderTabs);
                _propertyGridManager = new PropertyGridManager(_modelInstance, _imageContainer, _showHelp, _applyStyle);

                // Both grids share one container; SetControlVisibility keeps only one of them
                // visible at a time.
                _paramMgrInstance.AddControl(_dynamicGridManager.GetControl());
                _paramMgrInstance.AddControl(_propertyGridManager.GetControl());

                // ThemeParser is a static value set by the constructor and may be null, in which
                // case no theme is applied.
                if (GalviVexUtility.ThemeParser != null)
                {
                    GalviVexUtility.ThemeParser.ApplyTheme(_paramMgrInstance);
                }

                AssignEventHandlers();
            }
            catch (Exception ex)
            {
                LogException("[GalviVexManager][Init]", ex);
                // A BTException keeps its own message; any other exception is replaced with a
                // localized generic BTException, so collectors always receive a BTException.
                if (ex is BTException)
                {
                    CollectException(ex);
                }
                else
                {
                    CollectException(new BTException(Localize.GetString("err.UnableInitParametersManager")));
                }
            }
        }

        /// <summary>
        /// Rebuilds the model from the configuration XML, using the current WorkingFolder and
        /// localization strings. An editor scenario manager is created only when the model has an
        /// editor-scenario parameter; otherwise _editorScenarioManager stays null and the methods
        /// that use it become no-ops.
        /// </summary>
        private void InitModel()
        {
            _modelInstance = new Model.Entities(this._localizationStrings);
            XMLParametersParser.ParseXMLParametersFile(_modelInstance,
                                                       _imageContainer,
                                                       _configurationXml,
                                                       WorkingFolder,
                                                       _linkedToBTTree,
                                                       _localizeTag);

            Log("[GalviVexManager][InitModel]");

            Parameter tmp = _modelInstance.GetEditorScenarioParameter();

            if (tmp != null)
            {
                _editorScenarioManager = new EditorScenarioManager(WorkingFolder, GalviVexUtility.ApplicationName, this.Brand);
                // These three subscriptions are removed again in DisposeEditorScenarioManager.
                _editorScenarioManager.LogExceptionRequired += new LogExceptionRequiredEventHandler(_editorScenarioManager_LogExceptionRequired);
                _editorScenarioManager.LogRequired += new LogRequiredEventHandler(_editorScenarioManager_LogRequired);
                _editorScenarioManager.SetParameter(tmp);
                _editorScenarioManager.EditorScenarioClosed += new EditorScenarioClosedEventHandler(mgr_EditorScenarioClosed);
                // Copies the manager's current editor-scenario value back into the model parameter
                // after SetParameter.
                _modelInstance.UpdateEditorScenarioParameterValue(_editorScenarioManager.GetEditorScenarioValue);
            }
        }

        /// <summary>
        /// Raises one DynamicNodeCountChanged per dynamic node with isModified false, so listeners
        /// learn the counts after loading. Grid edits go through
        /// _dynamicGridManager_DynamicNodeCountChanged and pass their own flag.
        /// </summary>
        private void ForceDynamicNodeCount()
        {
            List<DynamicNode> dnodes = _modelInstance.GetAllDynamicNodes();

            foreach (DynamicNode node in dnodes)
            {
                RaiseDynamicNodeCountChangedEvent(node.NodeId, node.GetNumberOfEntities(), false);
            }
        }

        /// <summary>
        /// Raises LinkedPropertyChanged once per linked parameter, with the parameter's
        /// LinkedNodeId and current Value.
        /// </summary>
        private void UpdateLinkedValues()
        {
            List<Parameter> tmp = _modelInstance.GetAllLinkedParamters();
            tmp.ForEach(delegate(Parameter p) { RaiseLinkedPropertyChangedEvent(p.LinkedNodeId, p.Value); });
        }

        public override UserControl TheControl
        {
            get { return _paramMgrInstance; }
        }

        /// <summary>
        /// Rebuilds the plugin of every Plugin-type entity and reapplies its value; ChangeLanguage
        /// calls it after the model has switched language.
        /// </summary>
        private void ChangePluginLanguage()
        {
            _modelInstance.GetEntities(ModelEntityType.Plugin).ForEach(
                delegate(ModelEntity ntt)
                {
                    ntt.Plugin = PluginManager.CreatePlugin(ntt);
                    PluginManager.SetPluginValue(ntt);
                });
        }

        #region ctr
        /// <summary>
        /// GalviVexUtility, Localize and PluginManagerBase are set through the type names, so these
        /// assignments are static and affect every instance in the process. Unlike Init, the
        /// constructor lets its BTException escape when the configuration file is missing or cannot
        /// be loaded.
        /// </summary>
        public GalviVexManager(string applicationName,
                                          SDCComponentConfiguration configuration,
                                          string language,
                                          string basePath,
                                          string workingFolder,
                                          bool textId,
                                          BTThemeParser themeParser,
                                          Logger logger,
                                          TxtResourceManager callerResourceManager)
            : base(applicationName, configuration, language, basePath, workingFolder, textId, themeParser, logger, callerResourceManager)
        {
            GalviVexUtility.LangCode = base.Language;
            GalviVexUtility.TextId = base.TextId;
            GalviVexUtility.LogLevel = logger.GetLevel();
            GalviVexUtility.ApplicationName = base.ApplicationName;
            GalviVexUtility.ThemeParser = themeParser;

            // The shared plugin theme parser is only replaced when it is null; if reading it
            // throws, it is also treated as not set.
            bool themeParserAlreadySet = true;

            try
            {
                if (CalraVia.GUI.Plugins.Common.PluginManagerBase.ThemeParser == null)
                {
                    themeParserAlreadySet = false;
                }
            }
            catch
            {
                themeParserAlreadySet = false;
            }

            if (!themeParserAlreadySet)
            {
                CalraVia.GUI.Plugins.Common.PluginManagerBase.ThemeParser = themeParser;
            }

            _myLogger = logger;

            // Localize is set up before the file checks because their error messages come from
            // Localize.GetString.
            Localize.Master = base.CallerResourceManager;
            Localize.GalviVexResourceManager = GalviVexUtility.GetResourceManager(base.Language);
            ((BTResourceManager)Localize.GalviVexResourceManager).TextID = GalviVexUtility.TextId;
            
            // Path.Combine returns fnameConf unchanged when it is a rooted path, so the attribute
            // may hold either a relative or an absolute path.
            string fnameConf = base.Configuration.Attributes[confFileAttributeName];
            string pathConf = System.IO.Path.Combine(basePath, fnameConf);

            // A missing file gives err.ConfXmlNotFound and a load failure gives
            // err.ConfXmlNotValid, both with the full path; the original load exception is
            // dropped.
            if (!System.IO.File.Exists(pathConf))
            {
                throw new BTException(Localize.GetString("err.ConfXmlNotFound", pathConf));
            }
            else
            {
                try
                {
                    _configurationXml = new XmlDocument();
                    _configurationXml.Load(pathConf);
                }
                catch
                {
                    throw new BTException(Localize.GetString("err.ConfXmlNotValid", pathConf));
                }
            }

            // Random.Next returns a non-negative int, so the id looks like "GalviVex_1234567"; it
            // lets each instance give its image container its own id.
            string modelInstanceId = string.Format("{0}_{1}", _componentName, new Random().Next());

            _imageContainer = new PGImagesContainer(modelInstanceId, base.BasePath);
        }

        public string TmpMhzPath
        {
            set { _tmpMhzPath = value; }
        }

        /// <summary>
        /// Only stores the path; use SetMHZFile to also update an existing editor scenario manager.
        /// </summary>
        public string MhzPath
        {
            set { _mhzPath = value; }
        }

        /// <summary>
        /// A folder set before Init is also picked up, because InitModel reads WorkingFolder when
        /// it creates the editor scenario manager.
        /// </summary>
        public override void SetWorkingFolder(string workingFolder)
        {
            base.WorkingFolder = workingFolder;
            if (_editorScenarioManager != null)
            {
                _editorScenarioManager.SetWorkingFolder(base.WorkingFolder);
            }
        }

        public override void SetMHZFile(string mhzFullPath)
        {
            _mhzPath = mhzFullPath;
            if (_editorScenarioManager != null)
            {
                _editorScenarioManager.SetMHZFile(_mhzPath);
            }
        }

        /// <summary>
        /// Mirrors AssignEventHandlers. Removing with a new delegate instance works because
        /// delegate equality compares target and method. The null checks allow it to run after an
        /// Init that failed before creating the grids.
        /// </summary>
        private void UnAssignEventHandlers()
        {
            if (_propertyGridManager != null)
            {
                _propertyGridManager.ParameterModified -= new ParameterModifiedEventHandler(_propertyGridManager_ParameterModifiedEvent);
                _propertyGridManager.ErrorCollected -= new SDCErrorCollectedEventHandler(_propertyGridManager_ErrorCollected);
                _propertyGridManager.EditorScenarioRequested -= _propertyGridManager_EditorScenarioRequested;
            }

            if (_dynamicGridManager != null)
            {
                _dynamicGridManager.SaveDynamicNode -= new SaveDynamicNode(_dynamicGridManager_SaveDynamicNode);
                _dynamicGridManager.DynamicNodeCountChanged -= new DynamicNodeCountChangedEventHandlerInternal(_dynamicGridManager_DynamicNodeCountChanged);
                _dynamicGridManager.ValidationRequired -= new ValidationRequired_Internal(_dynamicGridManager_ValidationRequired);
                _dynamicGridManager.ProjectModified -= new EventHandler(_dynamicGridManager_ProjectModified);
                _dynamicGridManager.PropertyAdded -= new PropertyAddedCallback(_dynamicGridManager_PropertyAdded);
                _dynamicGridManager.PropertyModified -= new PropertyModifiedCallback(_dynamicGridManager_PropertyModified);
                _dynamicGridManager.FormalCheckRequired -= new FormalCheckRequiredEventHandler(_dynamicGridManager_FormalCheckRequired);
                _dynamicGridManager.LogRequired -= new LogRequiredEventHandler(_dynamicGridManager_LogRequired);
                _dynamicGridManager.LogExceptionRequired -= new LogExceptionRequiredEventHandler(_dynamicGridManager_LogExceptionRequired);
            }
        }

        /// <summary>
        /// Called once, at the end of Init; calling it again would register every handler twice.
        /// </summary>
        private void AssignEventHandlers()
        {
            if (_propertyGridManager != null)
            {
                _propertyGridManager.ErrorCollected += new SDCErrorCollectedEventHandler(_propertyGridManager_ErrorCollected);
                _propertyGridManager.ParameterModified += new ParameterModifiedEventHandler(_propertyGridManager_ParameterModifiedEvent);
                _propertyGridManager.EditorScenarioRequested += _propertyGridManager_EditorScenarioRequested;
            }

            if (_dynamicGridManager != null)
            {
                _dynamicGridManager.SaveDynamicNode += new SaveDynamicNode(_dynamicGridManager_SaveDynamicNode);
                _dynamicGridManager.DynamicNodeCountChanged += new DynamicNodeCountChangedEventHandlerInternal(_dynamicGridManager_DynamicNodeCountChanged);
                _dynamicGridManager.ValidationRequired += new ValidationRequired_Internal(_dynamicGridManager_ValidationRequired);
                _dynamicGridManager.ProjectModified += new EventHandler(_dynamicGridManager_ProjectModified);
                _dynamicGridManager.PropertyAdded += new PropertyAddedCallback(_dynamicGridManager_PropertyAdded);
                _dynamicGridManager.PropertyModified += new PropertyModifiedCallback(_dynamicGridManager_PropertyModified);
                _dynamicGridManager.FormalCheckRequired += new FormalCheckRequiredEventHandler(_dynamicGridManager_FormalCheckRequired);
                _dynamicGridManager.LogRequired += new LogRequiredEventHandler(_dynamicGridManager_LogRequired);
                _dynamicGridManager.LogExceptionRequired += new LogExceptionRequiredEventHandler(_dynamicGridManager_LogExceptionRequired);
            }
        }

        /// <summary>
        /// Relies on _editorScenarioManager, which exists only when InitModel found an
        /// editor-scenario parameter.
        /// </summary>
        void _propertyGridManager_EditorScenarioRequested(Parameter p)
        {
            _editorScenarioManager.SetParameter(p);
            _editorScenarioManager.ShowEditorScenario();
        }

        /// <summary>
        /// Copies the editor's value into the parameter and then runs the same path as a
        /// property-grid edit, so write-back, formal check and events all happen; failures go to
        /// CollectException.
        /// </summary>
        void mgr_EditorScenarioClosed(Parameter p)
        {
            try
            {
                p.SetEditorScenarioValue(_editorScenarioManager.GetEditorScenarioValue);
                this._propertyGridManager_ParameterModifiedEvent(p);
            }
            catch (Exception ex)
            {
                CollectException(ex);
            }
        }

        void _editorScenarioManager_LogRequired(object sender, string message)
        {
            this.Log(message);
        }

        void _editorScenarioManager_LogExceptionRequired(object sender, string sourceDescription, Exception ex)
        {
            this.LogException(sourceDescription, ex);
        }

        /// <summary>
        /// Does nothing when no editor scenario manager was created.
        /// </summary>
        public void ExportCSV(string defaultPath)
        {
            if (_editorScenarioManager != null)
            {
                _editorScenarioManager.MakeCSV(defaultPath);
            }
        }

        private void _propertyGridManager_ErrorCollected(object sender, Exception exception)
        {
            CollectException(exception);
        }

        /// <summary>
        /// Central path for a parameter edit: mark it modified, run its origin events, run the
        /// formal check, remember it for redraw, write it into the project XML, then notify.
        /// Computed parameters are refilled before ProjectModified is raised, so observers of that
        /// event see the recomputed values.
        /// </summary>
        private void _propertyGridManager_ParameterModifiedEvent(Parameter parameter)
        {
            parameter.Modified = true;

            // Receives _projectXml even when it is null, that is, when no project is open.
            this._propertyGridManager.ExecEventsByOrigin(parameter, _projectXml);

            // bisogna fare formalcheck per ogni param modificato!!
            ValidityItem tmpItem;
            // Uses this._localizationStrings, while the grid check uses
            // _modelInstance.LocalizationStrings; SetLocalizationString keeps the two in step.
            ValidatorManager.DoFormalCheck(parameter, parameter.Value, this._localizationStrings, out tmpItem);
            parameter.FormalValidity = tmpItem;

            // Mi tengo traccia del selectedEntity
            _selectedEntity = parameter;

            // The node id is looked up before notifying, because PropertyModified carries the node
            // that owns the parameter.
            string nodeId = _modelInstance.GetNodeIdByParameterId(parameter.Id);
            
            // Se c'è progetto scrivo Xml
            if (ExistsProject())
            {
                // Writes the value at the parameter's Leaf path; without a project this step is
                // skipped and only the model holds the value.
                XMLConfParser.SetLeaf(_projectXml, parameter.Leaf, parameter.Value);
            }

            // Segnalo property modificata
            RaisePropertyModifiedEvent(nodeId, parameter.LinkedNodeId, parameter.Value);

            // Aggiorno xml computed input
            ComputedParametersUtils.FillComputedParameters(this._modelInstance);
            
            // Segnalo project modified agli osservatori
            RaiseProjectModified();
        }

        /// <summary>
        /// Listeners read the keys "nodeId", "linkedToNode" and "nodeValue"; linkedToNode is the
        /// parameter's LinkedNodeId and may be null.
        /// </summary>
        private void RaisePropertyModifiedEvent(string nodeId, string linkedToNode, string value)
        {
            Dictionary<string, object> eventParam = new Dictionary<string, object>();

            eventParam.Add("nodeId", nodeId);
            eventParam.Add("linkedToNode", linkedToNode);
            eventParam.Add("nodeValue", value);

            RaiseEvent("PropertyModified", eventParam);
        }

        /// <summary>
        /// Keys are "nodeId" and "nodeValue"; SetProjectXml triggers it for every linked parameter
        /// through UpdateLinkedValues.
        /// </summary>
        private void RaiseLinkedPropertyChangedEvent(string nodeId, string value)
        {
            Dictionary<string, object> eventParam = new Dictionary<string, object>();

            eventParam.Add("nodeId", nodeId);
            eventParam.Add("nodeValue", value);

            RaiseEvent("LinkedPropertyChanged", eventParam);
        }

        /// <summary>
        /// Keys are "nodeId", "count" and "isModified"; the count is boxed as int and the flag as
        /// bool inside the object dictionary.
        /// </summary>
        private void RaiseDynamicNodeCountChangedEvent(string nodeId, int count, bool isModified)
        {
            Dictionary<string, object> eventParam = new Dictionary<string, object>();

            eventParam.Add("nodeId", nodeId);
            eventParam.Add("count", count);
            eventParam.Add("isModified", isModified);

            RaiseEvent("DynamicNodeCountChanged", eventParam);
        }

        void _dynamicGridManager_LogRequired(object sender, string message)
        {
            this.Log(message);
        }

        void _dynamicGridManager_LogExceptionRequired(object sender, string sourceDescription, Exception ex)
        {
            this.LogException(sourceDescription, ex);
        }

        private void _dynamicGridManager_ProjectModified(object sender, EventArgs args)
        {
            RaiseProjectModified();
        }

        /// <summary>
        /// Returns the validator's result and its ValidityItem; setEntityStatus is passed through
        /// so the grid decides whether the entity's status is updated.
        /// </summary>
        private bool _dynamicGridManager_FormalCheckRequired(ModelEntity ntt, object value, out ValidityItem item, bool setEntityStatus)
        {
            return ValidatorManager.DoFormalCheck(ntt, value, this._modelInstance.LocalizationStrings, out item, setEntityStatus);
        }

        private void _dynamicGridManager_ValidationRequired()
        {
        }

        private void _dynamicGridManager_DynamicNodeCountChanged(string nodeId, int count, bool isModified)
        {
            RaiseDynamicNodeCountChangedEvent(nodeId, count, isModified);
        }

        /// <summary>
        /// Without a project the node is not written; SetProjectXml writes every dynamic node when
        /// a project is loaded later.
        /// </summary>
        private void _dynamicGridManager_SaveDynamicNode(DynamicNode node)
        {
            if (!ExistsProject())
            {
                return;
            }

            XMLConfParser.WriteDynamicNodeToXml(_projectXml, node);
        }

        private void _dynamicGridManager_PropertyModified(GridCellEntity col)
        {
            this.ExecEventsForDynamicEntities(col);
        }

        /// <summary>
        /// A newly added row runs the origin events of each of its cells, the same way a single
        /// cell edit does.
        /// </summary>
        void _dynamicGridManager_PropertyAdded(GridEntity ntt)
        {
            foreach (GridCellEntity col in ntt.Entities)
            {
                this.ExecEventsForDynamicEntities(col);
            }
        }

        /// <summary>
        /// Events are selected by the cell's entity type id, model key and entity id; _projectXml
        /// is passed even when it is null.
        /// </summary>
        private void ExecEventsForDynamicEntities(GridCellEntity col)
        {
            EventsManager.ExecByOrigin(col.Model.EntityTypeId, col.Model.Key, col.EntityId, _modelInstance, _projectXml);
        }

        #endregion ctr

        #region log -modify

        /// <summary>
        /// All logging goes through these helpers, which do nothing when no logger was supplied.
        /// </summary>
        private void Log(string message)
        {
            if (_myLogger != null)
            {
                _myLogger.Log(message);
            }
        }

        private void Log(string message, object arg)
        {
            if (_myLogger != null)
            {
                _myLogger.Log(message, arg);
            }
        }

        private void LogException(string sourceDescription, Exception ex)
        {
            if (_myLogger != null)
            {
                _myLogger.LogException(sourceDescription, ex);
            }
        }

        #endregion log

        /// <summary>
        /// Shows exactly one of the two grids: the dynamic grid for dynamic nodes, the property
        /// grid otherwise.
        /// </summary>
        private void SetControlVisibility(bool isDynamic)
        {
            _dynamicGridManager.SetVisibility(isDynamic);
            _propertyGridManager.SetVisibility(!isDynamic);
        }

        /// <summary>
        /// Updates both the model category's Tag and the grid's displayed text, so a later redraw
        /// shows the same value.
        /// </summary>
        public void SetCategoryText(string idCategory, string value)
        {
            _modelInstance.GetCategory(idCategory).Tag = value;
            _propertyGridManager.SetCategoryText(idCategory, value);
        }

        /// <summary>
        /// The selected entity is cleared only when the node really changes, so reselecting the
        /// same node keeps the last edited parameter. The node is always drawn with clearNeeded
        /// true, which resets the dynamic grid's selected tab.
        /// </summary>
        private void ChangeSelectedNode(string nodeId)
        {
            if (!_selectedNode.Equals(nodeId))
            {
                _selectedEntity = null;
                _selectedNode = nodeId;
            }

            Draw(nodeId, true);
        }

        /// <summary>
        /// The TreeViewEventArgs are not used; only the node id matters.
        /// </summary>
        public void TreeNodeSelected(string nodeId, TreeViewEventArgs e)
        {
            ChangeSelectedNode(nodeId);
        }

        public void SetNode(string nodeId)
        {
            ChangeSelectedNode(nodeId);
        }

        /// <summary>
        /// Navigates to the place a validation item refers to and returns that node id, or an empty
        /// string when the leaf maps to no node or no parameter.
        /// </summary>
        public string RedrawFromValidityItem(CalraVia.Core.Validation.ProjectsValidity.ValidityItem item)
        {
            string nodeId;

            // Seleziono il nodo nel quale composeremo l'ordine
            nodeId = _modelInstance.GetFirstNodeIdFromLeaf(item.Leaf);
            if (string.IsNullOrEmpty(nodeId))
            {
                return string.Empty;
            }

            Node nextNode = _modelInstance.GetNode(nodeId);
            bool isDynamic = nextNode is DynamicNode;

            if (isDynamic)
            {
                DynamicNode dynamicNode = _modelInstance.GetDynamicNode(nodeId);
                PMTabPage tabPage = null;

                if (item.ItemId != null)
                {
                    // ItemId must be numeric, because int.Parse throws FormatException otherwise;
                    // for example "3" selects the tab page of entity 3.
                    tabPage = dynamicNode.GetTabPageFromEntityId(int.Parse(item.ItemId));
                }

                // The tab page is selected after ChangeSelectedNode, because its Draw call resets
                // the selected tab page and would undo an earlier selection.
                ChangeSelectedNode(nodeId);

                if (tabPage != null)
                {
                    _dynamicGridManager.SetTabPageSelected(tabPage);
                }

                return nodeId;
            }

            List<Parameter> parsToChange = this._modelInstance.GetLeafParameters(item.Leaf);

            if (parsToChange == null || parsToChange.Count == 0)
            {
                return string.Empty;
            }

            // Aggiorno il box di stallo e i connessi dalla selezione dell'arbore del configuratore:
            // Ricavo il nodeId dal parametro e non dalla leaf passata come parametro perchè vengono mostrati i fratelli del parametro
            // Quindi anche se sono sulla stessa pagina il controllo sarebbe sbagliato
            Parameter parameterToSel = parsToChange[0];
            nodeId = this._modelInstance.GetNodeIdByParameterId(parameterToSel.Id);

            ChangeSelectedNode(nodeId);
            
            _propertyGridManager.SetFocusOnAPropertyOfPropertyGrid(parameterToSel.Id);

            return nodeId;
        }

        /// <summary>
        /// The model applies the statuses relative to the current node and returns its own result;
        /// Filter goes through here.
        /// </summary>
        public bool SetEntityVisibility(List<GUIItemStatus> nodes)
        {
            return _modelInstance.UpdateEntityVisibility(nodes, _selectedNode);
        }

        /// <summary>
        /// Errors are raised as base error events instead of being thrown, so a failing handler
        /// does not stop the caller.
        /// </summary>
        private void CollectException(Exception ex)
        {
            RaiseErrorCollectedEvent(this, ex);
        }

        /// <summary>
        /// Unlike Redraw, the public Draw forgets the selected entity before drawing the current
        /// node.
        /// </summary>
        public override void Draw()
        {
            _selectedEntity = null;
            Draw(_selectedNode, false);
        }

        public override void Redraw()
        {
            base.Redraw();
            Draw(_selectedNode, false);
        }

        /// <summary>
        /// Picks the grid from the runtime type of the node, draws it, then switches visibility; it
        /// returns whether the node was dynamic.
        /// </summary>
        private bool Draw(string nodeId, bool clearNeeded)
        {
            if (clearNeeded)
            {
                _dynamicGridManager.ResetSelectedTabPage();
            }

            Node nodeSelected = _modelInstance.GetNode(nodeId);

            bool isDynamic = nodeSelected is DynamicNode;

            if (isDynamic)
            {
                _dynamicGridManager.Draw(_modelInstance.GetDynamicNode(nodeId));
            }
            else
            {
                _propertyGridManager.Draw(nodeId, _selectedEntity);
            }

            SetControlVisibility(isDynamic);

            return isDynamic;
        }

        #region validation result

        /// <summary>
        /// Statuses are reset first, so entities that no longer appear in any item lose their old
        /// status. Only the validities of this component's Id and of id -100 are taken, and each of
        /// their items sets the status of the linked entities.
        /// </summary>
        private void UpdateModel(ProjectValidityGroup prjValidityGroup)
        {
            // Aggiorno il model con lo stato di validità proveniente dal controllo all'esterno(transcoder)
            _modelInstance.ResetEntitiesStatus();
            int[] summedIds = new int[] { base.Id, -100 };
            List<ProjectValidity> prjValidities = ProjectValidityUtility.GetProjectsValidityFromIds(prjValidityGroup, summedIds);
            List<ValidityItem> items = ProjectValidityUtility.GetValidityItems(prjValidities);

            items.ForEach(delegate(ValidityItem item)
            {
                _modelInstance.SetLinkedEntitiesStatus(item);
            }
            );
        }

        /// <summary>
        /// If any UI part needs marshalling, the method calls itself through Invoke on the
        /// container and draws on the UI thread. If the container is null or has no handle yet, the
        /// update is marked done without drawing. The loop repeats until Invoke returns without an
        /// exception.
        /// </summary>
        private void SafeUpdateParametersManagerGraphic(ProjectValidityGroup prjValidityGroup)
        {
            if (GetInvokeRequired())
            {
                SafeUpdateParametersManagerGraphicCallBack cb = new SafeUpdateParametersManagerGraphicCallBack(SafeUpdateParametersManagerGraphic);

                bool intentDone = false;

                while (!intentDone)
                {
                    try
                    {
                        if (_paramMgrInstance != null && _paramMgrInstance.IsHandleCreated)
                        {
                            _paramMgrInstance.Invoke(cb, new object[] { prjValidityGroup });
                        }
                        intentDone = true;
                    }
                    catch (Exception)
                    { }
                }
            }
            else
            {
                Draw(_selectedNode, false);
            }
        }

        /// <summary>
        /// Matches SafeUpdateParametersManagerGraphic, so it can be passed to Invoke with the group
        /// as its only argument.
        /// </summary>
        private delegate void SafeUpdateParametersManagerGraphicCallBack(ProjectValidityGroup prjValidity);

        /// <summary>
        /// A missing part counts as needing invoke. For example, before Init all three parts are
        /// null, so it returns true; the caller then finds _paramMgrInstance null and skips
        /// drawing.
        /// </summary>
        private bool GetInvokeRequired()
        {
            bool gniv = _dynamicGridManager == null || _dynamicGridManager.GetInvokeRequired();
            bool gniv2 = _propertyGridManager == null || _propertyGridManager.GetInvokeRequired();
            bool gniv4 = _paramMgrInstance == null || _paramMgrInstance.InvokeRequired || _paramMgrInstance.GetInvokeRequired();

            return (gniv || gniv2 || gniv4);
        }

        /// <summary>
        /// Returns the model's own Hashtable, not a copy; GetData returns the same object.
        /// </summary>
        public System.Collections.Hashtable GetLeafNodeIdsMapping()
        {
            return _modelInstance.HLeafNodeIds;
        }

        #endregion validation result

        #region dispose

        /// <summary>
        /// Handlers are removed first, so no grid event reaches this instance while it is being
        /// torn down. The container, the grids, the editor manager and the model are each disposed
        /// and then nulled; the image container is readonly and is disposed last.
        /// </summary>
        public override void Dispose()
        {
            UnAssignEventHandlers();
            
            if (_paramMgrInstance != null)
            {
                _paramMgrInstance.Dispose();
                _paramMgrInstance = null;
            }

            if (_propertyGridManager != null)
            {
                _propertyGridManager.Dispose();
                _propertyGridManager = null;
            }

            if (_dynamicGridManager != null)
            {
                _dynamicGridManager.Dispose();
                _dynamicGridManager = null;
            }

            DisposeEditorScenarioManager();

            if (_modelInstance != null)
            {
                _modelInstance.Dispose();
                _modelInstance = null;
            }

            _imageContainer.Dispose();

            System.GC.Collect();
        }

        /// <summary>
        /// After it is nulled, ExportCSV and the sys address methods do nothing.
        /// </summary>
        private void DisposeEditorScenarioManager()
        {
            if (_editorScenarioManager != null)
            {
                _editorScenarioManager.Dispose();
                _editorScenarioManager.EditorScenarioClosed -= new EditorScenarioClosedEventHandler(mgr_EditorScenarioClosed);
                _editorScenarioManager.LogExceptionRequired -= _editorScenarioManager_LogExceptionRequired;
                _editorScenarioManager.LogRequired -= _editorScenarioManager_LogRequired;
                _editorScenarioManager = null;
            }
        }
        #endregion dispose

        /// <summary>
        /// Passes the component Id and the current project document, which is null when no project
        /// is open.
        /// </summary>
        private void RaiseProjectModified()
        {
            base.RaiseProjectModifiedEvent(this, base.Id, _projectXml);
        }

        #region sys address

        /// <summary>
        /// Forwarded only when an editor scenario manager exists; otherwise it is ignored.
        /// </summary>
        public void Set61KOSysAddress(string sysAddress)
        {
            if (_editorScenarioManager != null)
            {
                _editorScenarioManager.Set61KoSysAddress(sysAddress);
            }
        }

        public void Reset61KOSysAddress()
        {
            if (_editorScenarioManager != null)
            {
                _editorScenarioManager.Reset61KoSysAddress();
            }
        }

        #endregion sys address

        #region validity

        public List<string> GetLocalizationString()
        {
            return _localizationStrings;
        }
        
        /// <summary>
        /// Also pushes the strings into an existing model, so a call after Init keeps model-level
        /// and manager-level checks on the same list.
        /// </summary>
        public void SetLocalizationString(List<string> locStrings)
        {
            _localizationStrings = locStrings;
            if (_modelInstance != null)
            {
                _modelInstance.LocalizationStrings = locStrings;
            }
        }

        public bool IsFilterable()
        {
            return this._filterable;
        }

        public void SetFilterable(bool filterable)
        {
            this._filterable = filterable;
        }

        public bool Filter(List<GUIItemStatus> itemStatus)
        {
            return this.SetEntityVisibility(itemStatus);
        }

        public void SetUpdatable(bool updatable)
        {
            this._updatable = updatable;
        }

        public bool IsUpdatable()
        {
            return this._updatable;
        }

        /// <summary>
        /// Clears the selected entity, lets the model apply the values for the current node, and
        /// redraws only when the model reports a change and needRedraw is true.
        /// </summary>
        public void Update(System.Collections.Hashtable values, bool needRedraw)
        {
            this._selectedEntity = null;
            if (_modelInstance.ParameterValuesUpdate(values, _selectedNode))
            {
                if (needRedraw)
                {
                    this.Draw(_selectedNode, false);
                }
            }
        }

        #endregion validity

        /// <summary>
        /// The static language and resource managers are switched first so that the model, the
        /// dynamic grid and the plugins read the new strings. Leaf descriptions are rebuilt after
        /// the model has changed language, and the final Draw refreshes the property grid.
        /// </summary>
        public void ChangeLanguage(string langCode, TxtResourceManager newMasterRes)
        {
            GalviVexUtility.LangCode = langCode;
            Localize.GalviVexResourceManager = GalviVexUtility.GetResourceManager(langCode);
            Localize.Master = newMasterRes;

            this._modelInstance.ChangeLanguage();

            this._dynamicGridManager.ChangeLanguage();

            this._modelInstance.FillLeafParametersDescriptionHT();

            ChangePluginLanguage();

            this.Draw();
        }

        /// <summary>
        /// Reads the "linkedTo" configuration attribute: "7" gives 7, while a missing or
        /// non-numeric value gives null.
        /// </summary>
        public int? GetLinkedComponentId()
        {
            int? retValue = null;

            int localValue;

            if (base.Configuration.Attributes.ContainsKey("linkedTo"))
            {
                if (int.TryParse(base.Configuration.Attributes["linkedTo"], out localValue))
                {
                    retValue = localValue;
                }
            }

            return retValue;
        }

        public object GetData()
        {
            return GetLeafNodeIdsMapping();
        }

        public void SetData(object data)
        {
        }

        /// <summary>
        /// Only values of type string are accepted, and only the field is set; nothing is redrawn
        /// until a later Draw.
        /// </summary>
        public void SetSelectedObject(object obj)
        {
            string sel = obj as string;

            if (sel == null)
            {
                return;
            }

            this._selectedNode = sel;
        }

        public bool ExistsProject()
        {
            return (_projectXml != null);
        }

        public System.Collections.Hashtable GetLeafDescription()
        {
            return _modelInstance.HLeafParametersDescription;
        }

        /// <summary>
        /// The model is cleared first, so a null document leaves it in the no-project state. With a
        /// document, everything is read into the model, the editor value is reapplied, and each
        /// dynamic node is written back to the XML. The remaining steps run in both cases: formal
        /// checks come after the read so they see the loaded values, and the count and linked-value
        /// events come last, after computed values are filled.
        /// </summary>
        public void SetProjectXml(XmlDocument projectXml, SetProjectXmlAction action)
        {
            _modelInstance.Clear();

            this._projectXml = projectXml;

            if (ExistsProject())
            {
                XMLConfParser.ReadAll(this._modelInstance, this._projectXml);
                
                if (_editorScenarioManager != null)
                {
                    _modelInstance.UpdateEditorScenarioParameterValue(_editorScenarioManager.GetEditorScenarioValue);
                }

                List<DynamicNode> dynNodes = this._modelInstance.GetAllDynamicNodes();
                dynNodes.ForEach(delegate(DynamicNode node) 
                { 
                    XMLConfParser.WriteDynamicNodeToXml(_projectXml, node); 
                });
            }

            PluginManager.InitPluginsUtility(this._modelInstance);
            ValidatorManager.DoFormalChecks(this._modelInstance);
            this._propertyGridManager.ExecAllInit(_projectXml);
            ComputedParametersUtils.FillComputedParameters(this._modelInstance);
            ForceDynamicNodeCount();
            UpdateLinkedValues();
        }

        /// <summary>
        /// Claims the item only when its leaf is a key of HLeafNodeIds; nodeId is then the first
        /// node that uses that leaf, otherwise it stays null.
        /// </summary>
        public bool DoesManageValidityItem(ValidityItem vItem, out object nodeId)
        {
            nodeId = null;

            if (vItem == null || vItem.Leaf == null || this._modelInstance == null)
            {
                return false;
            }

            if (this._modelInstance.HLeafNodeIds.ContainsKey(vItem.Leaf))
            {
                nodeId = this._modelInstance.GetFirstNodeIdFromLeaf(vItem.Leaf);
                return true;
            }

            return false;
        }

        /// <summary>
        /// Restituisce gli errori provenienti dal formalcheck interno e linkati
        /// </summary>
        /// <returns></returns>
        public ProjectValidity GetCustomErrors()
        {
            // The component Id is passed so the returned errors are attributed to this component.
            return this._modelInstance.GetAllFormalErrors(this.Id);
        }

        /// <summary>
        /// Needs Init to have run, since both the container and the property grid are used without
        /// null checks.
        /// </summary>
        public void StartWait()
        {
            this._paramMgrInstance.UseWaitCursor = true;
            this._propertyGridManager.StartWait();
        }

        public void StopWait()
        {
            this._paramMgrInstance.UseWaitCursor = false;
            this._propertyGridManager.EndWait();
        }

        /// <summary>
        /// Returns the node id from RedrawFromValidityItem as an object, or an empty string when
        /// nothing matched.
        /// </summary>
        public object ValidityItemDoubleClicked(ValidityItem item)
        {
            return this.RedrawFromValidityItem(item);
        }

        /// <summary>
        /// The model statuses are always updated; the grids are redrawn only when updateGraphic is
        /// true, marshalled to the UI thread if needed.
        /// </summary>
        public void ValidationPerformed(ProjectValidityGroup projectValidityGroup, bool updateGraphic)
        {
            this.UpdateModel(projectValidityGroup);
            if (updateGraphic)
            {
                this.SafeUpdateParametersManagerGraphic(projectValidityGroup);
            }
        }

        /// <summary>
        /// Only "NodeClicked" (key "selectedNode") and "LinkedNodeTextChanged" (keys "category" and
        /// "value") are handled; any other type is ignored. A missing key throws
        /// KeyNotFoundException, and the method always returns null.
        /// </summary>
        public override object ManageEvent(string eventType, Dictionary<string, object> parameters)
        {
            string nodeId, category, value;

            switch (eventType)
            {
                case "NodeClicked":
                    nodeId = (string)parameters["selectedNode"];

                    SetNode(nodeId);
                    break;
                case "LinkedNodeTextChanged":
                    category = (string)parameters["category"];
                    value = (string)parameters["value"];
                    SetCategoryText(category, value);
                    break;
                default:
                    break;
            }

            return null;
        }

        
    }
}
