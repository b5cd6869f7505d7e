/*
 * Hosts the tree as a component. The constructor loads the XML file named by the configuration's
 * xmlfilename attribute. Init reads root options from it, parses it into a node collection and
 * creates the BTTree control, and Draw fills that control from the collection. Afterwards, direct
 * calls and ManageEvent change node text, counts, fonts, visibility and style classes on the
 * model, and SafeApplyTheme repaints on the UI thread. Mouse selections leave as NodeClicked
 * events and linked text changes as LinkedNodeTextChanged events. Validation results become node
 * classes through a leaf-to-node-id map given by SetData. Constructor, Init and Draw must run in
 * that order, since later members use _nodeCollection and _bttreeInst.
 */
namespace CalraVia.BTTree.Manager
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Drawing;
    using System.IO;
    using System.Windows.Forms;
    using System.Xml;
    using CalraVia.BTTree.Gui;
    using CalraVia.BTTree.Parser;
    using CalraVia.BTTree.Localization;
    using CalraVia.BTTree.Model;
    using CalraVia.BTTree.Parser;
    using CalraVia.Core.Exceptions;
    using CalraVia.Core.SDCCore;
    using CalraVia.Core.Utils;
    using CalraVia.GUI.Template.v2;
    using CalraVia.GUI.Template.v2.TreeView;
    using CalraVia.SdcComponent;
    using CalraVia.SdcComponent.Interfaces;
    using CalraVia.Core;
    using CalraVia.Core.Logging;
    using CalraVia.Core.Resources;
    using CalraVia.Core.Validation.ProjectsValidity;
    using System.Drawing.Text;
    using CalraVia.BTTree.Model;
    public class BTTreeManager : SDCComponent, IFilterable, ILanguageChangeable, ILinkable, IManageValidationResult, IStyle
    {
        const string _confFileAttributeName = "xmlfilename";
        const string BTTREE_XML_ATTRIBUTE_IMAGEROOT = "imageRoot";
        const string BTTREE_XML_ATTRIBUTE_ISFILTERABLE = "filterable";
        const string BTTREE_XML_ATTRIBUTE_APPLYCOUNTING = "applyCounting";
        const string BTTREE_XML_ATTRIBUTE_APPLYSTYLE = "applyStyle";
        const bool BTTREE_XML_ATTRIBUTE_APPLYCOUNTING_DEFAULT_VALUE = false;
        const bool BTTREE_XML_ATTRIBUTE_APPLYSTYLE_DEFAULT_VALUE = false;
        const string BTTREE_XML_ATTRIBUTE_TAG = "tag";
        const string BTTREE_XML_ATTRIBUTE_TAG_DEFAULTVALUE = "bttree";
        const string BTTREE_XML_ATTRIBUTE_CLASS = "class";
        const string BTTREE_XML_ATTRIBUTE_CLASS_DEFAULT_VALUE = "Default";

        string _imageRoot = string.Empty;
        /// <summary>
        /// Set once in the constructor to "BTTree_" plus a random number. The same key goes to
        /// XMLConfParser.ParseConfXml when images are loaded and to BTUtil.SafeDisposeImages in
        /// Dispose.
        /// </summary>
        readonly string _callerId = string.Empty; // To identify an allways seen images

        readonly System.Xml.XmlDocument _configurationXml;
        /// <summary>
        /// The last node chosen by a mouse click or by SetNodesStatus. Draw reselects it by Id
        /// after rebuilding the tree.
        /// </summary>
        CalraVia.BTTree.Model.BTTreeTreeNode _selectedNode = null;
        CalraVia.BTTree.Gui.BTTree _bttreeInst;
        bool _localizeTag;
        String _tag = string.Empty;
        String _class = String.Empty;
        bool _applyCounting;
        bool _applyStyle;
        CalraVia.BTTree.Model.BTTreeNodeCollection _nodeCollection;

        delegate void SafeApplyThemeCallback();

        public BTTreeManager(string applicationName, CalraVia.SdcComponent.SDCComponentConfiguration configuration, 
                            string language, string basePath, string exchangeFolder, bool textId, CalraVia.GUI.Template.v2.BTThemeParser themeParser,
                            CalraVia.Core.Logging.Logger logger, CalraVia.Core.Resources.TxtResourceManager callerResourceManager)
            : base(applicationName, configuration, language, basePath, exchangeFolder, textId, themeParser, logger, callerResourceManager)
        {
            // The localization resource managers are set up before the file check, so the errors
            // below already use localized messages.
            BTTreeUtility.ThemeParser = base.ThemeParser; // Qui mi setto il VecchioParser...
            // Imposto il ResManager MasterSdc nel BTTree
            Localize.Master = callerResourceManager;
            Localize.BttreeResourceManager = BTTreeUtility.GetResourceManager(base.Language);
            ((BTResourceManager)Localize.BttreeResourceManager).TextID = base.TextId;
            
            // Carico l'xml
            string confFile = System.IO.Path.Combine(base.BasePath, base.Configuration.Attributes[_confFileAttributeName]);
            
            if (!File.Exists(confFile))
            {
                throw new BTException(string.Format(Localize.BttreeResourceManager.GetString("err.xmlNotPresent"), confFile));
            }
            try
            {
                // Any failure while loading is turned into a BTException that names the file. A
                // missing file was already rejected just above.
                _configurationXml = new XmlDocument();
                _configurationXml.Load(confFile);
            }
            catch
            {
                throw new BTException(string.Format(Localize.GetString("err.xmlNotValid"), confFile));
            }
            //mette che se ci sono due alberi riesce comunque a caricarli
            _callerId = string.Format("{0}_{1}", "BTTree", new Random().Next());
        }

        // prende lo userControl del treeview
        public override System.Windows.Forms.UserControl TheControl
        {
            get
            {
                // Null until Init has created the BTTree control, and again after Dispose.
                return _bttreeInst;
            }
        }
        #region React to the events of ParameterManager
        //Show the selected node
        public void SetSelectedNode(string selectedNode, bool raiseEvents)
        {
            // The mute flag holds only for this one selection and is cleared right after, so later
            // mouse clicks raise events again.
            _muteSelecting = !raiseEvents;
            SelectNode(_nodeCollection.GetNode(selectedNode));
            _muteSelecting = false;
        }
        #endregion
        //disegna il treeview a seconda dei nodi
        public override void Draw()
        {
                    // The image list is assigned before the nodes are added, so the rebuilt nodes
                    // can resolve their images.
                    _bttreeInst.SetImageList(_nodeCollection.ImageList);
                    // Both the collection's node links and the control's nodes are cleared, so
                    // redrawing does not duplicate entries.
                    _nodeCollection.ClearAllNodes();
                    _bttreeInst.ClearNodes();
                    BTTreeUtility.AddNodesToTreeView(_bttreeInst.treeView, _nodeCollection);
                    _bttreeInst.ExpandAll();
                    // The selection is looked up again by Id in the rebuilt collection, and
                    // selection events are allowed.
                    if(_selectedNode != null)
                        this.SetSelectedNode(_selectedNode.Id, true);
                    // Applies the current style classes to the freshly added nodes.
                    SafeApplyTheme();
        }
        #region ISDCComponent
        /// <summary>
        /// When true, BTTreeNodeSelected drops selection notifications. Only SetSelectedNode sets
        /// it, and only for the length of its call.
        /// </summary>
        bool _muteSelecting;
        bool _filterable;

       //Inizializza il componente
        public override void Init()
        {
                    _muteSelecting = false;
                    // The default tag value "bttree" also serves as the name of the root element
                    // read from the configuration.
                    XmlNode rootNode = _configurationXml.SelectSingleNode(BTTREE_XML_ATTRIBUTE_TAG_DEFAULTVALUE);
                    bool filterable;
                    InitRootNodeParameters(rootNode, out filterable);
                    SetFilterable(filterable);
                    // Parsing must come after InitRootNodeParameters, because it uses the
                    // _imageRoot, _class and _localizeTag values set there.
                    _nodeCollection = XMLConfParser.ParseConfXml(_configurationXml, _callerId, _imageRoot, _class, _localizeTag);
                    _bttreeInst = new CalraVia.BTTree.Gui.BTTree();
                    _bttreeInst.InitComponent();
                    // Must follow the creation of _bttreeInst, because AssignEventHandlers does
                    // nothing while it is null.
                    AssignEventHandlers();
                    _bttreeInst.SetTreeviewTag(_tag);
        }
        #region Properties

        /// <summary>
        /// Maps a validation leaf name to a List&lt;string&gt; of node ids. The whole table is
        /// replaced through SetLeafNodeIdsMapping or SetData.
        /// </summary>
        private Hashtable _htLeafNodeIDs = new Hashtable();

        #endregion

       //inizializza il rootnode
        private void InitRootNodeParameters(XmlNode rootNode, out bool isFilterable)
        {
            // Missing attributes fall back to these defaults: tag "bttree", class "Default",
            // counting off, styling off, localization on, not filterable.
            this._tag = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(rootNode,BTTREE_XML_ATTRIBUTE_TAG,BTTREE_XML_ATTRIBUTE_TAG_DEFAULTVALUE);
            this._class = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(rootNode,BTTREE_XML_ATTRIBUTE_CLASS,BTTREE_XML_ATTRIBUTE_CLASS_DEFAULT_VALUE);
            this._applyCounting = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(rootNode,BTTREE_XML_ATTRIBUTE_APPLYCOUNTING,BTTREE_XML_ATTRIBUTE_APPLYCOUNTING_DEFAULT_VALUE);
            _applyStyle = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(rootNode,BTTREE_XML_ATTRIBUTE_APPLYSTYLE,BTTREE_XML_ATTRIBUTE_APPLYSTYLE_DEFAULT_VALUE);
            _localizeTag = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(rootNode, "localize", true);
            string imageRoot = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(rootNode,BTTREE_XML_ATTRIBUTE_IMAGEROOT,null);
            // Image paths are resolved against BasePath. With no imageRoot attribute, images come
            // from BasePath itself, and imageRoot "icons" gives BasePath combined with "icons".
            _imageRoot = (imageRoot == null) ? base.BasePath : System.IO.Path.Combine(base.BasePath, imageRoot);
            isFilterable = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(rootNode,BTTREE_XML_ATTRIBUTE_ISFILTERABLE,false);
        }

        #region Event raising and collecting
        private void AssignEventHandlers()
        {
            if (_bttreeInst == null)
                return;
            _bttreeInst.NodeSelected += new TreeViewEventHandler(this.BTTreeNodeSelected);
            
        }

        private void BTTreeNodeSelected(object sender, TreeViewEventArgs e)
        {
            // Ignored while SetSelectedNode runs with raiseEvents false.
            if (_muteSelecting) return;

            _selectedNode = e.Node as CalraVia.BTTree.Model.BTTreeTreeNode;

            // Clicks that do not resolve to a BTTreeTreeNode are ignored, but _selectedNode has
            // already been set to null.
            if (_selectedNode == null) return;

            RaiseNodeSelectedEvent(_selectedNode.Id);
        }

        private void RaiseNodeSelectedEvent(string nodeId)
        {
            Dictionary<string, object> parameters = new Dictionary<string, object>();
            parameters.Add("selectedNode", nodeId);
            // Listeners get the node Id under the key "selectedNode" in a NodeClicked event.
            RaiseEvent("NodeClicked", parameters);
        }

        #region ILinkable
        private void RaiseLinkedNodeTextChangedEvent(string category, string value)
        {
            Dictionary<string, object> parameters = new Dictionary<string, object>();
            parameters.Add("category", category);
            parameters.Add("value", value);
            // Tells listeners that the text of a node linked to a category changed, passing the
            // category and the new text.
            RaiseEvent("LinkedNodeTextChanged", parameters);
        }
        #endregion

        #endregion

        #region React to the parameters manager's events

        //Set the node modified
        [Obsolete]
        public void ParametersManager_PropertyModified(string nodeId,string linkedToNode,string nodeValue)
        {
            // Forwards unchanged to PropertyModified.
            PropertyModified(nodeId, linkedToNode, nodeValue);
        }

        public void PropertyModified(string nodeId, string linkedToNode, string nodeValue)
        {
            // The node is marked as modified only when the applyStyle option is on.
            if (_applyStyle)
            {
                SetNodeStyleModified(nodeId);
            }
            // The node text is replaced by the value only when the property is linked to a node.
            // Otherwise the label stays as it is.
            if (!string.IsNullOrEmpty(linkedToNode))
            {
                SetTextNode(nodeId, nodeValue);
            }
        }

        private void SetNodeStyleModified(string nodeId)
        {
            BTTreeNode targetNode = _nodeCollection.GetNode(nodeId);
            // Every call re-themes the whole tree through SafeApplyTheme, not just this node.
            targetNode.NodeClass = "NodeModified";
            SafeApplyTheme();
        }


        public void ChangeDynamicNodeCount(string nodeId,int count, bool isModified)
        {
            // The whole update is skipped when applyCounting is off, including the style change.
            if (!_applyCounting)
            {
                return;
            }
            // The modified style needs both the applyStyle option and isModified. The count text
            // is updated either way.
            if (_applyStyle)
            {
                if (isModified)
                    SetNodeStyleModified(nodeId);
            }
           SetTextNodeWithCounting(nodeId,count);
        }
        #endregion
       // mette il font per il style (modificato, aggionato..
        private FontStyle CreateFontStyle(bool bold, bool italic, bool underline)
        {
            // Flags are ORed onto Regular. For example, bold and underline give Bold | Underline,
            // and all three false give Regular.
            FontStyle fontStyle = FontStyle.Regular;
            if (bold)
                fontStyle |= FontStyle.Bold;
            if (italic)
                fontStyle |= FontStyle.Italic;
            if (underline)
                fontStyle |= FontStyle.Underline;

            return fontStyle;
        }

        private void SetNodeStyleFromProjectValidity(ProjectValidity prjVal, Hashtable htLeafNodeIDs)
        {
            // Every node starts from "NodeValid" before the validity items are applied.
            foreach (BTTreeNode node in this._nodeCollection.GetRowListOfNodes())
            {
                node.NodeClass = "NodeValid";
            }

            BTTreeNode targetNode;

            foreach (ValidityItem item in prjVal.GetWarnings())
            {
                if (htLeafNodeIDs.ContainsKey(item.Leaf))
                {
                    List<string> toIterate = htLeafNodeIDs[item.Leaf] as List<string>;
                    foreach (string targetNodeId in toIterate)
                    {
                        targetNode = _nodeCollection.GetNode(targetNodeId);
                        targetNode.NodeClass = "NodeWarning";
                    }
                }
            }
            // The passes run in the order warnings, errors, blocking. A node hit by both a warning
            // and an error ends as "NodeNotValid".
            foreach (ValidityItem item in prjVal.GetErrors())
            {
                if (htLeafNodeIDs.ContainsKey(item.Leaf))
                {
                    List<string> toIterate = htLeafNodeIDs[item.Leaf] as List<string>;
                    foreach (string targetNodeId in toIterate)
                    {
                        targetNode = _nodeCollection.GetNode(targetNodeId);
                        targetNode.NodeClass = "NodeNotValid";
                    }
                }
            }
            foreach (ValidityItem item in prjVal.GetBlocking())
            {
                if (htLeafNodeIDs.ContainsKey(item.Leaf))
                {
                    List<string> toIterate = htLeafNodeIDs[item.Leaf] as List<string>;
                    foreach (string targetNodeId in toIterate)
                    {
                        targetNode = _nodeCollection.GetNode(targetNodeId);
                        targetNode.NodeClass = "NodeNotValid";
                    }
                }
            }
            SafeApplyTheme();
        }

        #region Public Acions

        #region ISDCComponent
        //mette una corrispondenza tra leaf name e node id
        public void SetLeafNodeIdsMapping(Hashtable htLeafNodeIDs)
        {
            // Replaces the whole leaf-to-node-id table. Classes already set are not recomputed
            // until the next validation.
            _htLeafNodeIDs = htLeafNodeIDs;
        }
        #endregion

        #region Node actions
        // seleziona il nodo
        public void SelectNode(CalraVia.BTTree.Model.BTTreeTreeNode selectedNode)
        {
            // Selects on the control without raising NodeClicked, since only mouse clicks raise
            // it.
            _bttreeInst.SelectNode(selectedNode);
        }
        //Select the node
        public void SelectNode()
        {
            SelectNode(_selectedNode);
        }

        public void SetTextNode(string nodeId, string nodeText)
        {
            BTTreeTreeNode nodeToRename = _nodeCollection.GetNode(nodeId);

            // Off the UI thread, the control marshals the rename itself.
            _bttreeInst.SetTextNode(nodeToRename,nodeText); 
            
            // For linked nodes, the new text is also broadcast with the node's category so linked
            // components can follow.
            if (!String.IsNullOrEmpty(nodeToRename.LinkedCategory))
            {
                RaiseLinkedNodeTextChangedEvent(nodeToRename.LinkedCategory, nodeText);
            }
        }

        internal void SetTextNodeWithCounting(string nodeId,int count)
        {
            BTTreeTreeNode nodeToRename = _nodeCollection.GetNode(nodeId);
            // An unknown nodeId is silently ignored here.
            if (nodeToRename != null)
            {
                nodeToRename.Count = count;
                // GetNodeDescription adds the count. For example, a description "Files" and a
                // count of 3 give "Files (3)", and a count of 0 gives "Files".
                SetTextNode(nodeId, nodeToRename.GetNodeDescription());
            }
        }

        /// <summary>
        /// Set node font color with those extended to the children
        /// </summary>
        /// <param name="nodeId"></param>
        /// <param name="c"></param>
        public bool SetFontColor(string nodeId, Color c, bool extendToChild)
        {
            // The node list comes from GetAffectedNodes, and extendToChild is passed on. The
            // control then recolors that list in one update.
            List<BTTreeTreeNode> affectedNodes =
                _nodeCollection.GetAffectedNodes(nodeId, extendToChild);

            return _bttreeInst.SetFontColor(affectedNodes, c);
        }

        /// <summary>
        /// Reset node style to default
        /// </summary>
        public void ResetNodeStyleToDefault()
        {
            List<BTTreeTreeNode> allNodes = this._nodeCollection.GetRowListOfNodes();
            foreach (BTTreeTreeNode node in allNodes)
            {
                // Sets "Default", the configuration's default class value, not "NodeValid".
                node.NodeClass = BTTREE_XML_ATTRIBUTE_CLASS_DEFAULT_VALUE;
                // Linked nodes keep the text they got from their linked value. The others get
                // their description back, count included.
                if (!node.isLinked)
                {
                    node.Text = node.GetNodeDescription();
                }
            }
            SafeApplyTheme();
        }

        public void ResetStyleToDefault()
        {
            ResetNodeStyleToDefault();
        }

        public void SetNodeValid(string nodeId, bool valid)
        {
            BTTreeNode node = _nodeCollection.GetNode(nodeId);
            // A valid node goes back to "Default", not "NodeValid", so it looks like a node that
            // was never validated.
            if (!valid)
            {
                node.NodeClass = "NodeNotValid";
            }
            else
            {
                node.NodeClass = BTTREE_XML_ATTRIBUTE_CLASS_DEFAULT_VALUE;
            }
            SafeApplyTheme();
        }

        /// <summary>
        /// Set node font style with those extended to the children
        /// </summary>
        /// <param name="nodeId"></param>
        /// <param name="bold"></param>
        /// <param name="italic"></param>
        /// <param name="underline"></param>
        public bool SetFontStyle(string nodeId, bool bold, bool italic, bool underline, bool extendToChild)
        {
            List<BTTreeTreeNode> affectedNodes =
                _nodeCollection.GetAffectedNodes(nodeId, extendToChild);
            // The three flags are folded into one FontStyle, which replaces the affected nodes'
            // whole style.
            return _bttreeInst.SetFontStyle(affectedNodes, CreateFontStyle(bold, italic, underline));
        }

        /// <summary>
        /// Set node font size with those extended to the children
        /// </summary>
        /// <param name="nodeId"></param>
        /// <param name="size"></param>
        public bool SetFontSize(string nodeId, float size, bool extendToChild)
        {
            List<BTTreeTreeNode> affectedNodes =
                _nodeCollection.GetAffectedNodes(nodeId, extendToChild);
           return _bttreeInst.SetFontSize(affectedNodes, size);
        }

        public bool RemoveNode(string nodeId)
        {
            BTTreeTreeNode toRemove = _nodeCollection.GetNode(nodeId);
           // A null result from GetNode reaches BTTree.RemoveNode, which returns false.
           return _bttreeInst.RemoveNode(toRemove);
        }


        public bool SetNodesStatus(List<GUIItemStatus> nodesStatus)
        {
            bool changed = false;

            // The visibility of the model nodes is updated first, then the selection is checked
            // against it.
            _nodeCollection.UpdateNodeStatus(nodesStatus);
            // A missing or now hidden selection is replaced by the first visible root node, and
            // the result reports that the selection changed.
            if (_selectedNode == null || !_selectedNode.Visible)
            {
                _selectedNode=_nodeCollection.GetFirstVisibleRootNode();
                changed = true;
            }
            if (_selectedNode == null)
            {
                // With no visible root at all, the user is warned and false is returned.
                MessageBox.Show(null, Localize.GetString("noNodeSelected"), Localize.GetString("noNodeSelected.Caption"), MessageBoxButtons.OK,MessageBoxIcon.Exclamation,MessageBoxDefaultButton.Button1);
                return false;
            }
            // True only when the selection was replaced. An unchanged selection returns false.
            return changed;
        }
        #endregion

        #endregion

        #region Dispose
        /// <summary>
        /// Perform cleaning operation
        /// </summary>
        public override void Dispose()
        {
            // Images registered under this instance's _callerId are released first, then the
            // shared image resources.
            BTUtil.SafeDisposeImages(this._callerId);
           global::BTTree.Images.ResourceManager.ReleaseAllResources();
            // Handlers must be detached while _bttreeInst is still set, since
            // UnAssignEventHandlers returns early on null.
            UnAssignEventHandlers();
            if (_bttreeInst != null)
            {
                _bttreeInst.UnInit();
                _bttreeInst = null;
            }
        }

        private void UnAssignEventHandlers()
        {
            if (_bttreeInst == null)
                return;
            // A new delegate for the same method compares equal, so this removes the one added in
            // AssignEventHandlers.
            _bttreeInst.NodeSelected -= new TreeViewEventHandler(this.BTTreeNodeSelected);
        }
        #endregion

        #endregion
        // colleziona le eccezioni
        private void CollectException(Exception ex)
        {
            // Reports the exception through the base component, with this instance as the source.
            base.RaiseErrorCollectedEvent(this, ex);
        }

        /// <summary>
        /// Set node style from validity of the projects
        /// </summary>
        /// <param name="prjValidityGroup">Project validity group</param>
        private void UpdateModel(ProjectValidityGroup prjValidityGroup)
        {
            // Every node is reset to "NodeValid" first, so issues that have cleared up lose their
            // highlight.
            _nodeCollection.SetClassToAllNodes("NodeValid");

            // Validity is gathered for this component's own Id and for id -100.
            int[] ids = { base.Id, -100 };
            List<ProjectValidity> projVals = ProjectValidityUtility.GetProjectsValidityFromIds(prjValidityGroup, ids);


            List<ValidityItem> warnings = ProjectValidityUtility.GetValidityItemBySeverity(projVals, Severity.Warning);
            List<ValidityItem> errors = ProjectValidityUtility.GetValidityItemBySeverity(projVals, Severity.Error);
            List<ValidityItem> blocking = ProjectValidityUtility.GetValidityItemBySeverity(projVals, Severity.Critic);

            // The order matters: later calls overwrite earlier ones, so errors and blocking items
            // win over warnings on the same node.
            SetNodesClassFromValidityItemList(warnings, "NodeWarning");
            SetNodesClassFromValidityItemList(errors, "NodeNotValid");
            // Only the model changes here. Repainting is left to the caller, see
            // ValidationPerformed.
            SetNodesClassFromValidityItemList(blocking, "NodeNotValid");
        }

        internal void SafeApplyTheme()
        {
            // Off the UI thread, Invoke re-enters this method on the UI thread, where the else
            // branch applies the theme.
            if (_bttreeInst.InvokeRequired)
            {
                SafeApplyThemeCallback sit = new SafeApplyThemeCallback(SafeApplyTheme);
                _bttreeInst.Invoke(sit);
            }
            else
            {
                this._bttreeInst.ApplyTheme();
            }
        }

        private void SetNodesClassFromValidityItemList(List<ValidityItem> validityItemList, string newClass)
        {
            // Leaves with no entry in the map are skipped. Each mapped node id gets the given
            // class.
            validityItemList.ForEach(delegate(ValidityItem item)
            {
                if (_htLeafNodeIDs.ContainsKey(item.Leaf))
                {
                    List<string> toIterate = _htLeafNodeIDs[item.Leaf] as List<string>;
                    toIterate.ForEach(delegate(string nodeid)
                    {
                        BTTreeNode targetNode = _nodeCollection.GetNode(nodeid);
                        targetNode.NodeClass = newClass;
                    });
                }
            });
        }

        #region IFilterable Members
        /// <summary>
        /// Returns a value indicating if the component is filterable
        /// </summary>
        /// <returns>a bool value indicating if the commponent is filterable</returns>
        public bool IsFilterable()
        {
            // Reflects the "filterable" root attribute that Init read, unless SetFilterable later
            // changed it.
            return _filterable;
        }
        /// <summary>
        /// Sets if the component is filterable
        /// </summary>
        /// <param name="filterable">the filterable value</param>
        public void SetFilterable(bool filterable)
        {
            _filterable = filterable;
        }


        /// <summary>
        /// Applies the filter on the component
        /// </summary>
        /// <param name="itemStatus">the list of item statuses</param>
        /// <returns>a bool value indicating if the filter has been applied</returns>
        public bool Filter(List<GUIItemStatus> itemStatus)
        {
            // Returns SetNodesStatus's result: true only when the selection had to move to another
            // visible node.
            return SetNodesStatus(itemStatus);
        }
        #endregion

        #region ILanguageChangeable Members

        public void ChangeLanguage(string langCode, TxtResourceManager newMasterRes)
        {
            // The resource managers are swapped before any text is recomputed, because
            // GetNodeDescription reads through Localize.
            Localize.Master = newMasterRes;
            Localize.BttreeResourceManager = BTTreeUtility.GetResourceManager(langCode);

            // All renames happen between BeginUpdate and EndUpdateAndRefresh, so the tree repaints
            // once.
            _bttreeInst.BeginUpdate();

            foreach (BTTreeTreeNode node in _nodeCollection.GetRowListOfNodes())
            {
                // Linked nodes are skipped because their text is a value, not a localized TextId.
                if (!node.isLinked)
                {
                    //Update all the other nodes, included link target nodes
                    _bttreeInst.SetTextNode(node);
                }
            }

            _bttreeInst.EndUpdateAndRefresh();
        }
        #endregion

        #region ILinkable Members
        public int? GetLinkedComponentId()
        {
            int? linkedComponentId = null;
            int retVal;
            // Returns null when the "linkedTo" attribute is missing or not an integer. For
            // example, "12" gives 12 and "abc" gives null.
            if (base.Configuration.Attributes["linkedTo"] != null && int.TryParse(base.Configuration.Attributes["linkedTo"], out retVal))
            {
                linkedComponentId = retVal;
            }
            return linkedComponentId;
        }

        #endregion

        #region IManageValidationResult Members
        /// <summary>
        /// Get some data from the component
        /// </summary>
        /// <returns>returns null</returns>
        public object GetData()
        {
            // Always returns null.
            return null;
        }
        /// <summary>
        /// Sets some data on the component
        /// </summary>
        /// <param name="data">a hashtable mapping static xml leaves and bttree nodes ids.
        /// It is used to color some nodes in the tree to show validation errors and warnings</param>
        public void SetData(object data)
        {
            // Anything that is not a Hashtable, including null, is ignored and the current map is
            // kept.
            if (!(data is Hashtable))
                return;

            Hashtable toAssign = data as Hashtable;

            SetLeafNodeIdsMapping(toAssign);
        }
        /// <summary>
        /// Selects the node whose id is given, without raising the selection event
        /// </summary>
        /// <param name="obj">the id of the node to select; other objects are ignored</param>
        public void SetSelectedObject(object obj)
        {
                 // Anything that is not a string, including null, is ignored.
                 if (!(obj is string))
                return;

            SetSelectedNode(obj as string, false);
        }

        public object ValidityItemDoubleClicked(CalraVia.Core.Validation.ProjectsValidity.ValidityItem item)
        {
            // Always returns null, whatever item is passed.
            return null;
        }

        /// <summary>
        /// Method called by SummaryComponent when some validation is performed
        /// </summary>
        /// <param name="projectValidityGroup"></param>
        public void ValidationPerformed(ProjectValidityGroup projectValidityGroup, bool updateGraphic)
        {
            //Update the class to the model
            UpdateModel(projectValidityGroup);
            // The model is always updated. The tree is repainted only on request, so callers can
            // batch several validations.
            if (updateGraphic)
                SafeApplyTheme();
        }
        #endregion

        #region C056
        public override void Redraw()
        {
            // The base redraw runs first, then the node styles are applied again on the UI thread.
            base.Redraw();
            SafeApplyTheme();
        }

        #endregion

        #region TSMyHomeProject

        public override object ManageEvent(string eventType, Dictionary<string, object> parameters)
        {
            // Event parameters are read by key and cast directly. A missing key throws
            // KeyNotFoundException, and a value of the wrong type throws InvalidCastException.
            // Unknown event types are ignored, and the result is always null.
            switch (eventType)
            {

                case "PropertyModified":
                    {
                        string nodeId = (string)parameters["nodeId"];
                        string linkedToNode = (string)parameters["linkedToNode"];
                        string nodeValue = (string)parameters["nodeValue"];
                        this.PropertyModified(nodeId, linkedToNode, nodeValue);
                    }
                    break;

                case "LinkedPropertyChanged":
                    {
                        string nodeId = (string)parameters["nodeId"];
                        string nodeValue = (string)parameters["nodeValue"];
                        SetTextNode(nodeId, nodeValue);
                    }
                    break;

                case "DynamicNodeCountChanged":
                    {
                        string nodeId = (string)parameters["nodeId"];
                        int count = (int)parameters["count"];
                        bool isModified = (bool)parameters["isModified"];
                        this.ChangeDynamicNodeCount(nodeId, count, isModified);
                    }
                    break;

                default:
                    break;
            }
            return null;
        }

        #endregion
    }
}
