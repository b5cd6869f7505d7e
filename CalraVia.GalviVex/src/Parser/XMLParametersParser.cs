/*
 * Reads an XML parameter configuration into an Entities model: categories, parameters, grid-style
 * dynamic nodes, events and images, plus the plugin declarations that are kept in the shared
 * GalviVexUtility.PluginsHelper. ParseXMLParametersFile sets the order. Plugins are loaded first,
 * because plugin-typed parameters and columns look up their definitions there. Categories come
 * before parameters, because each parameter must name an existing category. Hierarchy and leaf
 * groups are built once both collections exist, and events are parsed last among the model parts.
 * The list, range and plugin helpers serve both static Parameter objects and GridCellEntityModel
 * columns through ModelEntity. The two InitRootNodeParameters overloads read root-level flags with
 * fixed defaults, among them the linkedToBTTree and localizeTag values the main entry point takes.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Xml;
using System.Linq;
using System.Windows.Forms;

using Janus.Windows.GridEX;

using CalraVia.GalviVex.Model;
using CalraVia.GalviVex.Utility;
using CalraVia.GalviVex.Managers;
using CalraVia.GalviVex.Localization;
using CalraVia.GUI.Plugins.Common.Reflection;
using CalraVia.Core;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Utils;
using CalraVia.GUI.Plugins.Common;

namespace CalraVia.GalviVex.Parser
{
    /// <summary>
    /// Holds no instance state and exposes only static methods, but ParsePlugins replaces the
    /// process-wide GalviVexUtility.PluginsHelper and ParseEvents can overwrite the static
    /// Event.MaxCycle. Parsing one file therefore affects whatever reads those statics afterwards.
    /// </summary>
    internal class XMLParametersParser
    {

        #region XML NAME ATTRIBUTES

        /// <summary>
        /// The first group of attribute names is read from the document element by
        /// InitRootNodeParameters. tag and tagCom are read on categories, parameters and grid
        /// entities. width, widthType and key are read only on dynamic-node columns.
        /// </summary>
        private const string XML_ATTRIBUTES_LOCALIZE = "localize";
        private const string XML_ATTRIBUTES_FILTERABLE = "filterable";
        private const string XML_ATTRIBUTES_DEFAULTSELECTEDNODE = "selectedNode";
        private const string XML_ATTRIBUTES_APPLYSTYLE = "applyStyle";
        private const string XML_ATTRIBUTES_CANREORDERTABS = "canReorderTabs";
        private const string XML_ATTRIBUTES_SHOWHELP = "showHelp";
        private const string XML_ATTRIBUTES_UPDATABLE = "updatable";
        private const string XML_ATTRIBUTES_TAGCOM = "tagCom";
        private const string XML_ATTRIBUTES_TAG = "tag";
        private const string XML_ATTRIBUTES_WIDTH = "width";
        private const string XML_ATTRIBUTES_WIDTHTYPE = "widthType";
        private const string XML_DYNAMICNODES_COLUMNS_KEY = "key";

        // Plugins attributes name
        private const string XML_PLUGINNAME_AUTOMATIONADDRESS = "automationaddress";
        private const string XML_PLUGINNAME_CONDTIME = "condtime";
        private const string XML_PLUGINNAME_IPADDRESS = "ipaddress";
        private const string XML_PLUGINNAME_VCTADDRESS = "vctaddress";
        private const string XML_PLUGINNAME_MULTIMEDIASOURCES = "multimediasources";
        private const string XML_PLUGINNAME_SCHEDULESCENARIO = "schedscen";
        private const string XML_PLUGINNAME_IPMEDIAPLAYER = "ipmediaplayer";
        private const string XML_PLUGINNAME_CONDDEVICE = "conddevice";
        private const string XML_PLUGINNAME_IMPROVEDSCENARIO = "improvedscenario";
        private const string XML_PLUGINNAME_MUTILMEDIAADDRESS = "multimediaaddress";
        private const string XML_PLUGINNAME_WEEKDAYS = "days";
        private const string XML_PLUGINNAME_IPADDRESSRANGE = "ipaddressrange";
        private const string XML_PLUGINNAME_GEOGRAPHICCOORDINATES = "geographiccoordinates";
        private const string XML_PLUGINNAME_OPENCOMMANDBLOCK = "opencommandblock";
        private const string XML_PLUGINNAME_VDESYSTEM = "vdesystem";
        
        private const string XML_PLUGINNAME_HOMEPAGEDESIGN = "homepagedesign";
        #endregion

        #region Static Parameters Parsing Methods

        /// <summary>
        /// Parse all the parameters stored in the XML confPars, add all this information
        /// inside the model, and load also the images. 
        /// </summary>
        /// <param name="e"></param>
        /// <param name="imageContainer"></param>
        /// <param name="confXml"></param>
        internal static void ParseXMLParametersFile(Entities e, PGImagesContainer imageContainer, XmlDocument confXml, String exchangeFolder, Boolean linkedToBTTree, Boolean localizeTag)
        {
            // Any failure in the steps below leaves Entities partly filled, because nothing here
            // rolls back the categories, parameters or events that were added before the error.
            try
            {
                //setting entity list

                XmlNode rootNode = confXml.DocumentElement;

                // Must run before any parameter or column parsing. ParsePlugin, reached from both
                // ParseParameters and ParseDynamicNodes, resolves plugin definitions through the
                // helper that this call replaces.
                ParsePlugins(rootNode);

                // Categories have to be registered before ParseParameters runs, because that
                // method looks up each parameter's IdCat in e and throws when the lookup returns
                // null.
                ParseCategories(e, rootNode, linkedToBTTree, localizeTag);
                ParseParameters(e, rootNode, linkedToBTTree, localizeTag);

                // Both steps walk e.GetAllParameters() and e.GetAllCategories(), so they run only
                // after both collections are complete; running them earlier would group or link
                // only part of the model.
                CreateLeafParamterGroups(e);
                SetCategoriesParametersHierarchy(e);

                // Only nodes whose style/view mode is "grd" are turned into DynamicNode objects
                // here; property-grid ("prp") nodes are not registered by this path.
                ParseDynamicNodes(e, rootNode, localizeTag);

                // Fill Event structure

                e.FillLeafNodeIdHT();
                // Both lookup tables are filled after the leaf groups and dynamic nodes exist and
                // before any event is parsed.
                e.FillLeafParametersDescriptionHT();
                ParseEvents(e, rootNode);
                // Sorting happens once, after ParseEvents has added every declared event; events
                // added later would not be re-sorted.
                e.OrderEventsByPriority();

                // Images come last and are optional: a document without an images element adds
                // nothing to the container.
                ParseImages(e, rootNode, imageContainer);
            }
            catch (Exception ex)
            {
                // A BTException passes through unchanged, so messages built by the inner parsers
                // (which often include the offending node's XML) reach the caller. Any other
                // exception, such as a FormatException from a bool or int attribute, is turned
                // into a BTException whose text is the localized header plus the original message.
                // Callers can therefore catch BTException alone.
                if (ex is BTException)
                    throw ex;
                else
                    throw new BTException(Localize.GetString("err.parsXMLParsingError") + "\n" +
                                                     Localize.GetString("err.exceptionMsg") + ex.Message);
            }  
        }



        /// <summary>
        /// Set the parent categories (if exists) and the refnced parameters
        /// </summary>
        /// <param name="e"></param>
        private static void SetCategoriesParametersHierarchy(Entities e)
        {
            // Root categories, those whose XML had no idCatFather, are skipped. Each other
            // category is attached as a child of the category whose Id equals its IdFather.
            // Because all categories are registered before this runs, a child may appear before
            // its parent in the document.
            e.GetAllCategories().ForEach((category) =>
            {
                if (!category.IsRoot)
                {
                    Category parentCategory = e.GetCategory(category.IdFather);
                    parentCategory.AddChildCategory(category);
                }
            });

            // Set for each category its referenced parameters
            e.GetAllParameters().ForEach((par) =>
            {
                // No null check is needed for well-formed input: ParseParameters has already
                // thrown for any parameter whose IdCat did not resolve, so every lookup here finds
                // a category.
                Category parentCategory = e.GetCategory(par.IdCat);
                parentCategory.AddChildParameter(par);
            });
        }

        /// <summary>
        /// Parse the XML document and store the categories data 
        /// </summary>
        /// <param name="e"></param>
        /// <param name="rootNode"></param>
        /// <param name="linkedToBTTree"></param>
        private static void ParseCategories(Entities e, XmlNode rootNode, Boolean linkedToBTTree, Boolean localizeTag)
        {
            // Files linked to the tree nest categories under each tree node, giving
            // "nodes/node/categories/category". Flat files keep them directly under the root as
            // "categories/category". Categories from every tree node end up in one list.
            var selectCategoriesExpression = linkedToBTTree ? String.Format("{0}/{1}", "nodes/node", "categories/category") : "categories/category";
            
            //si sposta lo xpath per recuperare le category
            XmlNodeList categoriesNodes = rootNode.SelectNodes(selectCategoriesExpression);

            // An absent list is reported with a localized error instead of being treated as an
            // empty configuration.
            if (categoriesNodes == null)
                throw new BTException(Localize.GetString("err.CategoriesNotFound"));

            // Categories are stored by their Id, so ids must be distinct across the whole file,
            // including across different tree nodes.
            List<Category> categories = CreateAllCategories(categoriesNodes, linkedToBTTree, localizeTag);
            categories.ForEach((category) =>
            {
                e.AddCategory(category.Id, category);
            });
        }

        /// <summary>
        /// Creates a list of category objects from a container of xml nodes representing category data
        /// </summary>
        /// <param name="categoriesNodes"></param>
        /// <param name="linkedToBTTree"></param>
        /// <returns></returns>
        private static List<Category> CreateAllCategories(XmlNodeList categoriesNodes, Boolean linkedToBTTree, Boolean localizeTag)
        {
            List<Category> categories = new List<Category>();
            // A single counter spans every category in document order, across all tree nodes. With
            // two tree nodes holding two categories each, Order runs 0, 1, 2, 3 and does not
            // restart at 0 for the second node.
            int order = 0;

            foreach (XmlNode catNode in categoriesNodes)
            {
                if (catNode.Name.Equals("category"))
                {
                    // "1" is the node id given to every category when the file is not linked to
                    // the tree; it matches the default selectedNode that InitRootNodeParameters
                    // returns.
                    var tmpNodeId = "1"; //default

                    if (linkedToBTTree)
                    {
                        // The XPath guarantees the shape node/categories/category, so going up two
                        // levels reaches the tree node. That node's id attribute becomes the
                        // category's NodeId. A tree node without an id makes this line throw, and
                        // the outer handler turns that into a generic parsing error.
                        var parentCat = catNode.ParentNode;
                        var parentNodes = parentCat.ParentNode;
                        tmpNodeId = parentNodes.Attributes["id"].Value;
                    }

                    categories.Add(ParseCategoryNode(catNode, tmpNodeId, order++, localizeTag));
                }
            }

            return categories;
        }


        /// <summary>
        /// Parse the attributes of the given node, creating a category object 
        /// </summary>
        /// <param name="catNode"></param>
        /// <param name="nodeId"></param>
        /// <returns></returns>
        private static Category ParseCategoryNode(XmlNode catNode, String nodeId, int order, Boolean localizeTag)
        {
            // Order and LocalizeTag are set before any attribute is read, so they are present even
            // on categories that omit the optional attributes. Of the attributes, only id is
            // mandatory.
            Category cat = new Category();
            cat.Order = order;
            cat.LocalizeTag = localizeTag;

            cat.NodeId = nodeId;
            if (catNode.Attributes["id"] != null)
                cat.Id = catNode.Attributes["id"].Value.ToString();
            else
               throw new BTException("Category without id");


            // tag and tagCom are optional; when absent the Category keeps whatever initial Tag and
            // TagComm values its own class gives it.
            if (catNode.Attributes[XML_ATTRIBUTES_TAG] != null)
                cat.Tag = catNode.Attributes[XML_ATTRIBUTES_TAG].Value.ToString();

            if (catNode.Attributes[XML_ATTRIBUTES_TAGCOM] != null)
                cat.TagComm = catNode.Attributes[XML_ATTRIBUTES_TAGCOM].Value.ToString();


            // A missing idCatFather is the only thing that marks a category as root.
            // SetCategoriesParametersHierarchy relies on IsRoot to decide whether to look up a
            // parent.
            if (catNode.Attributes["idCatFather"] != null)
                cat.IdFather = catNode.Attributes["idCatFather"].Value.ToString();
            else    //questo parametro non c'è quindi è root
                cat.IsRoot = true;

            // Boolean.Parse accepts only "true" or "false", ignoring case and surrounding
            // whitespace. A value such as "1" or "yes" throws FormatException, which the outer
            // handler wraps.
            if (catNode.Attributes["islinked"] != null)
                cat.IsLinked = Boolean.Parse(catNode.Attributes["islinked"].Value.ToString());

            return cat;
        }
        


        /// <summary>
        /// Parse the XML document and store the parametrs 
        /// </summary>
        /// <param name="e"></param>
        /// <param name="rootNode"></param>
        /// <param name="linkedToBTTree"></param>
        private static void ParseParameters(Entities e, XmlNode rootNode, Boolean linkedToBTTree, Boolean localizeTag)
        {
             // Same layout rule as categories: "nodes/node/parameters/parameter" when linked to
             // the tree, "parameters/parameter" otherwise.
             var selectParametersExpression = linkedToBTTree ? String.Format("{0}/{1}", "nodes/node", "parameters/parameter") : "parameters/parameter";

            XmlNodeList parsNodes = rootNode.SelectNodes(selectParametersExpression);
            if (parsNodes == null)
                throw new BTException("Parameters node not found");

            // Every parameter node is fully parsed before any is registered, so a malformed
            // parameter anywhere in the file stops parsing before e receives any of them.
            List<Parameter> parameters = GetAllParameters(parsNodes, localizeTag);
            foreach (Parameter p in parameters)
            {
                // The parameter is stored before its category is checked. When the check fails, e
                // already holds this parameter and all earlier ones.
                e.AddParameter(p.Id, p);
                // Check if the category exist
                Category cat = e.GetCategory(p.IdCat);
                if(cat==null)
                    throw new BTException("Parameter-referenced category not found");
            }

            // A second pass runs after every parameter is registered and its category validated,
            // so computed parameters are handed to e only once the full parameter set is present.
            foreach (Parameter tmpPar in parameters)
            {
                if (tmpPar.IsComputed)
                {
                    e.AddParameterLinkedToComputedField(tmpPar);
                }
            }
        }

        /// <summary>
        /// Parse all <parameter> nodes of the xml document
        /// </summary>
        /// <returns></returns>
        private static List<Parameter> GetAllParameters(XmlNodeList parsNodes, Boolean localizeTag)
        {
            // The order counter follows document order across all parameter nodes, including those
            // under different tree nodes, and becomes Parameter.Order.
            List<Parameter> parameters = new List<Parameter>();
            int order = 0;

            foreach (XmlNode parNode in parsNodes)
            {
                parameters.Add(ParseParameterNode(parNode, order++, localizeTag));
            }

            return parameters;
        }

        /// <summary>
        /// Parse the attributes of the given node, filling a parameter object
        /// </summary>
        /// <param name="parNode"></param>
        private static Parameter ParseParameterNode(XmlNode parNode, int order, Boolean localizeTag)
        {
            // Non-BTException failures inside this method are reported with the parameter's full
            // OuterXml, so the message identifies the node even when its id could not be read.
            try
            {
                if (parNode == null)
                {
                    throw new BTException(Localize.GetString("err.ParameterNodeNull"));
                }

                // Order and LocalizeTag come from the caller; everything else is taken from the
                // node's attributes and children below.
                Parameter par = new Parameter();
                par.Order = order;
                par.LocalizeTag = localizeTag;

                // Imposto l'Id della nuova parameter
                string strName = "id";

                // id and idCat are mandatory. Their errors use localized templates that receive
                // the node XML or the parameter id together with the missing attribute name.
                if (parNode.Attributes[strName] != null)
                    par.Id = parNode.Attributes[strName].Value.ToString();
                else
                    throw new BTException(string.Format(Localize.GetString("err.ParameterWithoutId"), parNode.OuterXml, strName));

                strName = "idCat";
                if (parNode.Attributes[strName] != null)
                    par.IdCat = parNode.Attributes[strName].Value.ToString();
                else
                    throw new BTException(string.Format(Localize.GetString("err.ParameterWithoutAttribute"), par.Id, strName));


                // Imposto il tipo della parametro;
                par.Type = parNode.Attributes["type"] != null
                                        ? (ModelEntityType)GalviVexUtility.ConvertType(parNode.Attributes["type"].Value)
                                        : ModelEntityType.Undefined;


                if (parNode.Attributes["dir"] != null)
                    par.Dir = parNode.Attributes["dir"].Value;

                // EditorScenario is cleared for every parameter and filled only for the
                // EditorScenari type.
                par.EditorScenario = null;
                // The fixed Tag and TagComm keys are assigned before the tag and tagCom attributes
                // are read, so they act as defaults that those attributes can still override.
                // projectName is required: when it is missing, reading Value throws, and the catch
                // replaces that error with a localized one.
                if (par.Type == ModelEntityType.EditorScenari)
                {
                    // Questi attributi sono obbligatori e non possono essere rimossi , Sono riempoiti con dei valori di default
                    par.Tag = "editorScenari.Name";
                    par.TagComm = "editorScenari.Description";

                    try
                    {
                        string OSJString = "tiwebscript.osj";
                        string ProjectName = parNode.Attributes["projectName"].Value;
                        par.EditorScenario = new EditorScenarioInfo(ProjectName, OSJString);
                    }
                    catch
                    {
                        throw new BTException(Localize.GetString("err.EditorScenariNodeNotCorrect"));
                    }
                }

                // Imposto il Tag della parametro
                if (parNode.Attributes[XML_ATTRIBUTES_TAG] != null)
                    par.Tag = parNode.Attributes[XML_ATTRIBUTES_TAG].Value.ToString();

                // Imposto il Commento della parametro
                if (parNode.Attributes[XML_ATTRIBUTES_TAGCOM] != null)
                    par.TagComm = parNode.Attributes[XML_ATTRIBUTES_TAGCOM].Value.ToString();

                // Imposto l'Enabled della parametro
                if (parNode.Attributes["readOnly"] != null)
                    par.ReadOnly = bool.Parse(parNode.Attributes["readOnly"].Value.ToString());

                // Imposto il Mandatory della parametro
                if (parNode.Attributes["mandatory"] != null)
                    par.Mandatory = bool.Parse(parNode.Attributes["mandatory"].Value.ToString());

                // Imposto Le immagini della parametro
                if (parNode.Attributes["img"] != null)
                    par.IdImgList.Add(parNode.Attributes["img"].Value.ToString());

                // The declared type selects which child element is parsed. NumericRange needs
                // <range>, List, NumericList and TagList need <list>, TrackBar needs <params>, and
                // Plugin needs a pluginType attribute. Other types read no extra structure. This
                // uses the declared type, before a computedOperator can change it to String
                // further down.
                switch (par.Type)
                {
                    case ModelEntityType.NumericRange:
                        ParseNumericRange(parNode, par);
                        break;
                    case ModelEntityType.List:
                        ParseList(parNode, par);
                        break;
                    case ModelEntityType.NumericList:
                        ParseNumericList(parNode, par);
                        break;
                    case ModelEntityType.TagList:
                        ParseTagList(parNode, par);
                        break;
                    case ModelEntityType.Plugin:
                        ParsePlugin(parNode, par);
                        break;
                    case ModelEntityType.TrackBar:
                        ParseTrackbar(parNode, par);
                        break;
                }

                // Imposto la regular expression della parametro
                if (parNode.Attributes["regExp"] != null)
                    par.RegExp = parNode.Attributes["regExp"].Value;

                // Imposto il messaggio associato alla regular expression della parametro
                if (parNode.Attributes["regExpMsg"] != null)
                    par.RegExpMsg = parNode.Attributes["regExpMsg"].Value;

                // Se posso settare anche il valore di default lo faccio

                XmlNode defNode = parNode.SelectSingleNode("default");

                // InnerXml keeps any markup inside <default>, so <default>5</default> gives "5",
                // while nested elements would be kept as text with their tags. Value starts equal
                // to the default.
                if (defNode != null)
                {
                    par.DefaultValue = defNode.InnerXml;
                    par.Value = par.DefaultValue;
                   
                }
                else
                    if (par.Type != ModelEntityType.EditorScenari)    // Se non c'è il nodo default lo dico con una costante
                    {
                        par.DefaultValue = Localize.GetString("GalviVex.ValueNotSet");
                        par.Value = par.DefaultValue;
                    }

                // Parameters are visible unless a visible attribute parses to false.
                par.Visible = true;
                if (parNode.Attributes["visible"] != null)
                    par.Visible = Boolean.Parse(parNode.Attributes["visible"].Value.ToString());


                // CreateLeafParamterGroups trims this value and groups only parameters whose leaf
                // is not blank; a whitespace-only leaf leaves the parameter ungrouped.
                if (parNode.Attributes["leaf"] != null)
                {
                    par.Leaf = parNode.Attributes["leaf"].Value.ToString();
                }

                // Enabled is changed only when the attribute is present; otherwise the Parameter
                // keeps its own initial Enabled value.
                if (parNode.Attributes["enabled"] != null)
                {
                    bool enableParameter = Boolean.Parse(parNode.Attributes["enabled"].Value);
                    par.Enabled = enableParameter;
                }

                if (parNode.Attributes["linkedToNode"] != null)
                    par.LinkedNodeId = parNode.Attributes["linkedToNode"].Value.ToString();

                
                // A computedOperator overrides earlier settings: the parameter becomes read-only
                // even if readOnly="false" was given, and its type becomes String whatever was
                // declared. ParseComputedInfo is called after the type is reassigned, as its own
                // contract requires.
                if (parNode.Attributes["computedOperator"] != null)
                {
                    //N.B The parameter is ReadOnly and has unknown value at this parsing step
                    par.IsComputed = true;
                    par.ReadOnly = true;
                    par.Type = ModelEntityType.String;
                    ParseComputedInfo(parNode, par);
                }

                return par;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                else
                    throw new BTException(string.Format(Localize.GetString("err.UnableParseStaticParameterNode"), parNode.OuterXml));
            }
        }

        /// <summary>
        /// Shared by static parameters and grid columns through ModelEntity. Both bounds come from
        /// a mandatory &lt;range&gt; child, for example &lt;range min="0" max="100"/&gt; gives
        /// SetRange(0, 100). int.Parse throws on non-integer text, and that error is wrapped by the
        /// callers' handlers. The order of min and max is not checked here.
        /// </summary>
        internal static void ParseNumericRange(XmlNode parNode, ModelEntity me)
        {
            XmlNode parRangeNode = parNode.SelectSingleNode("range");
            if (parRangeNode == null)
                throw new BTException("Parameter of type range without range definition");

            int min, max;
            if (parRangeNode.Attributes["min"] != null)
                min = int.Parse(parRangeNode.Attributes["min"].Value.ToString());
            else
                throw new BTException("Invalid range, min value not specified");

            if (parRangeNode.Attributes["max"] != null)
                max = int.Parse(parRangeNode.Attributes["max"].Value.ToString());
            else
                throw new BTException("Invalid range, max value not specified");

            me.SetRange(min, max);
        }


        /// <summary>
        /// Parse the node and create the ComputedInfo object if the node is to be computed;
        /// This method must be called AFTER the assignment of the entity type.
        /// </summary>
        /// <param name="node"></param>
        internal static void ParseComputedInfo(XmlNode node, Parameter p)
        {
            // Every failure in this method, including the BTException from the default case, a
            // missing computedValues attribute, or an unknown operator text, ends up as the same
            // localized ComputedAttributeNotValid error.
            try
            {
                ComputedInfo info = new ComputedInfo();
                // sum, diff and concat are the operators accepted. All three read the referenced
                // ids from computedValues split on ';', so "a;b;c" yields three entries, and
                // "a;;b" yields an empty middle entry, because Split keeps empty strings. concat
                // also reads an optional prefix, suffix and concatenationString.
                info.ComputedOperator = ComputedInfo.ConvertOperatorType(node.Attributes["computedOperator"].Value);
                switch (info.ComputedOperator)
                {
                    case ComputedOperatorType.concat:
                        if (node.Attributes["prefix"] != null) { info.Prefix = node.Attributes["prefix"].Value;}
                        if (node.Attributes["suffix"] != null) { info.Suffix = node.Attributes["suffix"].Value;}
                        if (node.Attributes["concatenationString"] != null) { info.ConcatenationString = node.Attributes["concatenationString"].Value;}
                        info.Parameters = node.Attributes["computedValues"].Value.Split(new char[]{';'});
                        break;
                    case ComputedOperatorType.sum:
                        info.Parameters = node.Attributes["computedValues"].Value.Split(new char[]{';'});
                        break;
                    case ComputedOperatorType.diff:
                        info.Parameters = node.Attributes["computedValues"].Value.Split(new char[]{';'});
                        break;

                    default:
                        throw new BTException(Localize.GetString("err.ComputedAttributeNotValid"));
                }

                // ComputedInfo is attached only after the operator and operand list were parsed
                // without error.
                p.ComputedInfo = info; //update parameter-level info
            }
            catch (Exception)
            {
                throw new BTException(Localize.GetString("err.ComputedAttributeNotValid"));
            }
        }



        /// <summary>
        /// Reads every &lt;list-item&gt; under a mandatory &lt;list&gt; child, in document order.
        /// text and value are mandatory on each item; img is optional and is also added to the
        /// entity's IdImgList. A &lt;list&gt; with no items is accepted and produces an empty list.
        /// </summary>
        internal static void ParseList(XmlNode parNode, ModelEntity p)
        {

            // per la gestione dei parametri dipendenti
            string enableParameters = string.Empty;
            string disableParameters = string.Empty;

            XmlNode parListNode = parNode.SelectSingleNode("list");
            if (parListNode == null)
                throw new BTException("Parameter of type list without list definition");

            XmlNodeList parListNodes = parListNode.SelectNodes("list-item");

            foreach (XmlNode parTextValueNode in parListNodes)
            {
                string text;
                if (parTextValueNode.Attributes["text"] != null)
                    text = parTextValueNode.Attributes["text"].Value.ToString();
                else
                    throw new BTException("Invalid list-item, text not specified");
                
                string value;
                if (parTextValueNode.Attributes["value"] != null)
                    value = parTextValueNode.Attributes["value"].Value.ToString();
                else
                    throw new BTException("Invalid list-item, value not specified");

                string img = string.Empty;

                 if (parTextValueNode.Attributes["img"] != null)
                 {
                    img = parTextValueNode.Attributes["img"].Value;
                    p.IdImgList.Add(img);
                 }

                // per la gestione dei parametri dipendenti 
                enableParameters = string.Empty;
                if (parTextValueNode.Attributes["enableParameters"] != null)
                    enableParameters = parTextValueNode.Attributes["enableParameters"].Value;

                disableParameters = string.Empty;
                if (parTextValueNode.Attributes["disableParameters"] != null)
                    disableParameters = parTextValueNode.Attributes["disableParameters"].Value;

                // The item text is passed in both of the first two positions, and false is passed
                // where ParseTagList passes true.
                p.AddListItem(text, text, value, false, img);
            }
        }

        /// <summary>
        /// Same structure as ParseList, but errors use the localized InvalidListItem template
        /// filled with the missing attribute name. Items are added through the four-argument
        /// AddListItem overload with true.
        /// </summary>
        internal static void ParseTagList(XmlNode parNode, ModelEntity p)
        {
            XmlNode parListNode = parNode.SelectSingleNode("list");
            if (parListNode == null)
                throw new BTException("Parameter of type taglist without list definition");

            XmlNodeList parListNodes = parListNode.SelectNodes("list-item");
            // strName holds the attribute being read, so the error template can name exactly the
            // attribute that was missing.
            string strName = string.Empty;

            foreach (XmlNode parTextValueNode in parListNodes)
            {
                strName = "text";
                string text;
                if (parTextValueNode.Attributes[strName] != null)
                    text = parTextValueNode.Attributes[strName].Value.ToString();
                else
                    throw new BTException(string.Format(Localize.GetString("err.InvalidListItem"), strName));

                strName = "value";
                string value;
                if (parTextValueNode.Attributes[strName] != null)
                    value = parTextValueNode.Attributes[strName].Value.ToString();
                else
                    throw new BTException(string.Format(Localize.GetString("err.InvalidListItem"), strName));


                string img = string.Empty;
                strName = "img";
                if (parTextValueNode.Attributes[strName] != null)
                {
                    img = parTextValueNode.Attributes[strName].Value;
                    p.IdImgList.Add(img);
                }


                p.AddListItem(text, value, true, img);
            }
        }

        /// <summary>
        /// Expands the inclusive min..max range of the mandatory &lt;list&gt; child into one item
        /// per integer, with the same string as text, label and value. min="1" max="3" adds "1",
        /// "2", "3". When min is greater than max, the loop adds nothing and no error is raised.
        /// </summary>
        internal static void ParseNumericList(XmlNode parNode, ModelEntity p)
        {
            XmlNode parListNode = parNode.SelectSingleNode("list");
            if (parListNode == null)
                throw new BTException("Parameter of type numeric without list definition");

            int min, max;
            if (parListNode.Attributes["min"] != null)
                min = int.Parse(parListNode.Attributes["min"].Value.ToString());
            else
                throw new BTException("Invalid numeric list, min value not specified");

            if (parListNode.Attributes["max"] != null)
                max = int.Parse(parListNode.Attributes["max"].Value.ToString());
            else
                throw new BTException("Invalid numeric list, max value not specified");

            for (int i = min; i <= max; i++)
            {
                p.AddListItem(i.ToString(), i.ToString(), i.ToString(), false, string.Empty);
            }
        }

        /// <summary>
        /// Reads a mandatory &lt;params&gt; child. min, max and isPercentage are required;
        /// textValueRatio and step default to 1. Parsed values are checked before anything is
        /// written to the parameter, so a rejected combination leaves its trackbar properties
        /// untouched.
        /// </summary>
        internal static void ParseTrackbar(XmlNode parNode, ModelEntity p)
        {
            XmlNode parListNode = parNode.SelectSingleNode("params");
            if (parListNode == null)
                throw new BTException("Parameter of type trackbar without params definition");

            int min, max;
            int step = 1;
            bool isPercentage;
            float textValueRatio = 1;

            if (parListNode.Attributes["min"] != null)
                min = int.Parse(parListNode.Attributes["min"].Value.ToString());
            else
                throw new BTException("Invalid trackbar min, min value not specified");

            if (parListNode.Attributes["max"] != null)
                max = int.Parse(parListNode.Attributes["max"].Value.ToString());
            else
                throw new BTException("Invalid trackbar max, min value not specified");
            
            if (parListNode.Attributes["isPercentage"] != null)
                isPercentage = bool.Parse(parListNode.Attributes["isPercentage"].Value.ToString());
            else
                throw new BTException("Invalid percentage, value not specified");

            if (parListNode.Attributes["textValueRatio"] != null)
                textValueRatio = float.Parse(parListNode.Attributes["textValueRatio"].Value.ToString());
            if (parListNode.Attributes["step"] != null)
                step= int.Parse(parListNode.Attributes["step"].Value.ToString());

            // textValueRatio must be at least 1, and a ratio above 1 is accepted only with step 1.
            // textValueRatio="10" with no step passes. textValueRatio="10" step="5" throws.
            // textValueRatio="1" step="5" passes.
            if (textValueRatio < 1)
                throw new BTException("'textValueRatio' must be equal or greater than 1");
            if (textValueRatio > 1 && step != 1)
                throw new BTException("attributes combination not supported: 'textValueRatio > 1' and 'step != 1'");

            (p as Parameter).TrackBarMin = min;
            (p as Parameter).TrackBarMax = max;
            (p as Parameter).TrackBarIsPercentage = isPercentage;
            (p as Parameter).TrackBarTextValueRatio = textValueRatio;
            (p as Parameter).TrackBarStep = step;
        }

        /// <summary>
        /// pluginType is mandatory. Its definition comes from GalviVexUtility.PluginsHelper, so
        /// ParsePlugins must have run for the current file first. Any pluginPars/par children are
        /// handed to the PluginInstance.
        /// </summary>
        internal static void ParsePlugin(XmlNode parNode, ModelEntity p)
        {
            if (parNode.Attributes["pluginType"] == null)
                throw new BTException("PluginType attribute is mandatory for plugin parameters");

            p.PluginTypeString = parNode.Attributes["pluginType"].Value;
            var pluginDef = GalviVexUtility.PluginsHelper.GetPluginDefinition(p.PluginTypeString);

            // Parsing plugin parameters if exist
            XmlNodeList parListNodes = parNode.SelectNodes("pluginPars/par");
            p.PluginInstance = new PluginInstance(pluginDef, parListNodes, GalviVexUtility.PluginsHelper);

            bool pluginUesSetValues;
            // useSetValue is applied only when it parses as a boolean; a missing or unparsable
            // value is skipped silently and the PluginInstance keeps its own setting.
            if (parNode.Attributes["useSetValue"] != null && bool.TryParse(parNode.Attributes["useSetValue"].Value, out pluginUesSetValues))
                p.PluginInstance.PluginUseSetValues = pluginUesSetValues;

            // The plugin object is created last, after PluginTypeString and the fully configured
            // PluginInstance are set on the entity.
            p.Plugin = PluginManager.CreatePlugin(p);
        }

        /// <summary>
        /// Joins the strings with the separator placed between them: ["a","b","c"] with "," gives
        /// "a,b,c". Because the separator is added only once the accumulated string is non-empty,
        /// leading empty entries vanish, so ["","b"] gives "b". An empty list gives an empty
        /// string.
        /// </summary>
        private static string GetRowStrings(List<string> strList, string separator)
        {
            string str = string.Empty;

            foreach (string currStr in strList)
            {
                str += (string.IsNullOrEmpty(str) ? string.Empty : separator) + currStr;
            }

            return str;
        }

        /// <summary>
        /// For each parameter with a non-blank leaf, adds it to that leaf's group and then reorders
        /// the group list in place by ascending Progr. Since the list is re-sorted after every
        /// addition, it stays ordered as parameters arrive. Progr values 3, 1, 2 end up as 1, 2, 3.
        /// </summary>
        private static void CreateLeafParamterGroups(Entities e)
        {
            e.GetAllParameters().ForEach((p) =>
            {
                if (!p.Leaf.Trim().Equals(string.Empty))
                {
                    e.AddLeafParameter(p.Leaf, p);

                    List<Parameter> leafParameters = e.GetLeafParameters(p.Leaf);

                    //ordina elementi interni al vettore leafParameters al fine di poterli mostrare in ordine di visualizzazione all'utente 
                    for (int i = 0; i < leafParameters.Count - 1; i++)
                    {
                        // An exchange sort: position i keeps the smallest Progr found among the
                        // later entries. Parameters with equal Progr are not swapped with each
                        // other.
                        for (int j = i + 1; j < leafParameters.Count; j++)
                        {
                            Parameter tmp = null;
                            if (leafParameters[j].Progr < leafParameters[i].Progr)
                            {
                                //switch
                                tmp = leafParameters[j];
                                leafParameters[j] = leafParameters[i];
                                leafParameters[i] = tmp;
                            }
                        }
                    }
                }
            });
        }

        #endregion


        /// <summary>
        /// The event-declarations element is optional, and a document without it leaves the event
        /// list empty.
        /// </summary>
        private static void ParseEvents(Entities e, XmlNode rootNode)
        {
            XmlNode eventDeclarations = rootNode.SelectSingleNode("event-declarations");
            if (eventDeclarations == null)
            {
                //we'll assume it's ok, as this node is a later add
                return;
            }

            // maxCycle writes a static value, so it applies to every Event, including events
            // loaded from other files. When the attribute is absent, the previous value stays.
            if (eventDeclarations.Attributes["maxCycle"] != null)
                Event.MaxCycle = Int32.Parse(eventDeclarations.Attributes["maxCycle"].Value);

            XmlNodeList eventNodes = eventDeclarations.SelectNodes("event");
            foreach (XmlNode eventNode in eventNodes)
            {
                // id, priority, origin, target, conditionOp and a condition value are mandatory
                // for each event. An id that GetEventType does not recognise is stored with type
                // undefined rather than rejected.
                Event nEvent = new Event();
                if(eventNode.Attributes["id"] != null)
                    nEvent.Id = eventNode.Attributes["id"].Value;
                else
                    throw new BTException("Event node without id declaration");

                nEvent.Type = GetEventType(nEvent.Id);

                if (eventNode.Attributes["priority"] != null)
                    nEvent.Priority = Int32.Parse(eventNode.Attributes["priority"].Value);
                else
                    throw new BTException("Event node without priority declaration");

                if (eventNode.Attributes["origin"] != null)
                    nEvent.Origin = eventNode.Attributes["origin"].Value;
                else
                    throw new BTException("Event node without origin declaration");
                
                // Recupero dell'attributo 'startMode' cambiata la logica solo se il parametro viene specificato nel file xml
                nEvent.OnlyOnInit = EventStart.OnInit | EventStart.Runtime;
                if (eventNode.Attributes["startMode"] != null)
                    nEvent.OnlyOnInit = (EventStart)Enum.Parse(
                            typeof(EventStart), eventNode.Attributes["startMode"].Value.ToString());


                // Events are recursive unless a recursive attribute parses to false.
                nEvent.Recursive = true;
                if (eventNode.Attributes["recursive"] != null)
                    nEvent.Recursive = Boolean.Parse(eventNode.Attributes["recursive"].Value.ToString());

                if (eventNode.Attributes["target"] != null)
                    nEvent.Target = eventNode.Attributes["target"].Value;
                else
                    throw new BTException("Event node without target declaration");


                string condOpStr = "";
                if (eventNode.Attributes["conditionOp"] != null)
                    condOpStr = eventNode.Attributes["conditionOp"].Value;
                else
                    throw new BTException("Event node without conditionOp declaration");
                // An unrecognised operator string maps to Undefined instead of raising an error.
                nEvent.CondOperator = GetConditionOperator(condOpStr);

                // A <conditionValue> child takes precedence over a conditionValue attribute. The
                // child's InnerXml is used, so markup inside it is kept. One of the two forms must
                // be present.
                XmlNode condValueNode = eventNode.SelectSingleNode("conditionValue");
                if (condValueNode != null)
                    nEvent.ConditionValue = condValueNode.InnerXml;
                else if (eventNode.Attributes["conditionValue"] != null)
                    nEvent.ConditionValue = eventNode.Attributes["conditionValue"].Value;
                else
                    throw new BTException(Localize.GetString("err.Events.ConditionValueRequired"));

                // targetValue follows the same child-before-attribute precedence but is optional.
                // CheckTargetValueRequired then rejects a missing value for set-property-value
                // events.
                nEvent.TargetValue = null; // allowed to be null
                XmlNode targetValueNode = eventNode.SelectSingleNode("targetValue");
                if (targetValueNode != null)
                    nEvent.TargetValue = targetValueNode.InnerXml;
                else if (eventNode.Attributes["targetValue"] != null)
                    nEvent.TargetValue = eventNode.Attributes["targetValue"].Value;

                if (!CheckTargetValueRequired(nEvent))
                    throw new BTException(Localize.GetString("err.Events.TargetValueRequired", nEvent.Type.ToString()));

                // targetLocalize is set only when present; otherwise the Event keeps its own
                // default. entityId stays null when the attribute is absent.
                if (eventNode.Attributes["targetLocalize"] != null)
                    nEvent.TargetLocalize = Boolean.Parse(eventNode.Attributes["targetLocalize"].Value);

                nEvent.EntityID = null;
                if (eventNode.Attributes["entityId"] != null)
                    nEvent.EntityID = eventNode.Attributes["entityId"].Value;

                e.AddEvent(nEvent);
            }
        }

        /// <summary>
        /// Maps the operator text exactly and case-sensitively. "startWith" matches, but
        /// "StartWith" or "startsWith" become Undefined.
        /// </summary>
        private static ConditionOperator GetConditionOperator(string condOpStr)
        {
            ConditionOperator condOp = ConditionOperator.Undefined;
            switch (condOpStr)
            {
                case "=":
                    condOp = ConditionOperator.Equal;
                    break;
                case "!=":
                    condOp = ConditionOperator.NotEqual;
                    break;
                case ">":
                    condOp = ConditionOperator.GreaterThan;
                    break;
                case "<":
                    condOp = ConditionOperator.LessThan;
                    break;
                case ">=":
                    condOp = ConditionOperator.GreaterEqualThan;
                    break;
                case "<=":
                    condOp = ConditionOperator.LessEqualThan;
                    break;
                case "in":
                    condOp = ConditionOperator.In;
                    break;
                case "contains":
                    condOp = ConditionOperator.ContainsStr;
                    break;
                case "startWith":
                    condOp = ConditionOperator.StartWith;
                    break;
                case "endWith":
                    condOp = ConditionOperator.EndWith;
                    break;
                default:
                    condOp = ConditionOperator.Undefined;
                    break;
            }

            return condOp;
        }

        /// <summary>
        /// Returns false only for a set_property_value event with a null TargetValue. An empty
        /// targetValue attribute still counts as present.
        /// </summary>
        private static bool CheckTargetValueRequired(Event e)
        {
            if (e.Type == EventTypes.set_property_value && e.TargetValue == null)
                return false;
                
            return true;
        }

        /// <summary>
        /// Matching is exact. Property events use hyphens ("enable-property"), while the two
        /// dynamic-node events use underscores ("run_enable_dynamic_node"). A misspelled id gives
        /// undefined.
        /// </summary>
        private static EventTypes GetEventType(string id)
        {
            EventTypes type;

            switch (id)
            {
                case "enable-property":
                    type = EventTypes.enable_property;
                    break;
                case "disable-property":
                    type = EventTypes.disable_property;
                    break;
                case "hide-property":
                    type = EventTypes.hide_property;
                    break;
                case "show-property":
                    type = EventTypes.show_property;
                    break;
                case "set-property-value":
                    type = EventTypes.set_property_value;
                    break;
                case "reset-to-default":
                    type = EventTypes.reset_to_default;
                    break;
                
                //Dynamic nodes 
                case "run_disable_dynamic_node":
                    type = EventTypes.run_disable_dynamic_node;
                    break;
                case "run_enable_dynamic_node":
                    type = EventTypes.run_enable_dynamic_node;
                    break;
                case "change-regexp":
                    type = EventTypes.change_regexp;
                    break;
                
                default:
                    type = EventTypes.undefined;
                    break;
            }

            return type;
        }


      
        /// <summary>
        /// Each grid-mode tree node becomes a DynamicNode stored under its id; ids must be distinct
        /// within the file.
        /// </summary>
        private static void ParseDynamicNodes(Entities e, XmlNode rootNode, Boolean localizeTag)
        {
            foreach (XmlNode nodeNode in GetAllDynamicXmlNode(rootNode))
            {
                var node = ParseDynamicNode(nodeNode, localizeTag);
                e.AddNode(node.NodeId, node);
            }
        }


        /// <summary>
        /// Registers grid-mode nodes first and property-grid nodes second, in the same Entities
        /// node table.
        /// </summary>
        private static void ParseNodes(Entities e, XmlNode rootNode, Boolean localizeTag)
        {
            ParseDynamicNodes(e, rootNode, localizeTag);

            ParseStaticNodes(e, rootNode);
        }

        /// <summary>
        /// Property-grid nodes carry only their id and the PropertyGrid mode. A node without an id
        /// makes the Value access throw, because no check is done here.
        /// </summary>
        private static void ParseStaticNodes(Entities e, XmlNode rootNode)
        {
            foreach (XmlNode nodeNode in GetAllStaticXmlNode(rootNode))
            {
                var node = new Node();
                node.Mode = NodeViewMode.PropertyGrid;
                node.NodeId = nodeNode.Attributes["id"].Value;
                e.AddNode(node.NodeId, node);
            }
        }

        private static XmlNodeList GetAllDynamicXmlNode(XmlNode rootNode)
        {
            // Selects tree nodes whose style/view element has mode="grd"; GetAllStaticXmlNode
            // selects mode="prp". Nodes with any other mode are selected by neither.
            return rootNode.SelectNodes("nodes/node[style/view/@mode='grd']");
        }

        private static XmlNodeList GetAllStaticXmlNode(XmlNode rootNode)
        {
            return rootNode.SelectNodes("nodes/node[style/view/@mode='prp']");
        }

        //Dynamic nodes 

        private static DynamicNode ParseDynamicNode(XmlNode node, Boolean localizeTag)
        {
            // id, a parameters/entity child and its dataSource attribute are required. When the
            // entity child or the style/editing child is missing, the resulting
            // NullReferenceException is caught below and reported as a localized
            // UnableParseDynamicNode error.
            try
            {
                DynamicNode dn = new DynamicNode();
                string strName = "id";

                if (node.Attributes[strName] != null)
                    dn.NodeId = node.Attributes[strName].Value;
                else
                    throw new BTException(
                        string.Format(Localize.GetString("err.AttributeMandatory"), strName));

                strName = "dataSource";
                XmlNode parsEntityNode = node.SelectSingleNode("parameters/entity");
                if (parsEntityNode.Attributes[strName] != null)
                    dn.DataSource = parsEntityNode.Attributes[strName].Value;
                else
                    throw new BTException(Localize.GetString("err.DataSourceMandatory"));


                // Editing is parsed before the entity model, so a bad editing block stops parsing
                // before any column is read.
                dn.Editing = ParseEditing(node.SelectSingleNode("style/editing"));

                // The node id and data source are passed down so every column can record its node
                // and build its full leaf path.
                dn.EntityModel = ParseEntityModel(parsEntityNode, dn.DataSource, dn.NodeId, localizeTag);
                return dn;

            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                else
                    throw new BTException(Localize.GetString("err.UnableParseDynamicNode"));
            }
        }

        /// <summary>
        /// Every editing attribute and the tabPages child are optional. Absent ones keep the
        /// Editing object's initial values, and text that fails bool or int parsing is turned into
        /// a BTException.
        /// </summary>
        private static Editing ParseEditing(XmlNode node)
        {
            try
            {
                Editing editing = new Editing();
                string strName = "allowAddOrRemoveItem";

                if (node.Attributes[strName] != null)
                    editing.AddOrRemoveItem = bool.Parse(node.Attributes[strName].Value);

                strName = "maxItems";

                if (node.Attributes[strName] != null)
                    editing.MaxItems = int.Parse(node.Attributes[strName].Value);

                strName = "maxPages";

                if (node.Attributes[strName] != null)
                    editing.MaxPages = int.Parse(node.Attributes[strName].Value);

                strName = "minPages";

                if (node.Attributes[strName] != null)
                    editing.MinPages = int.Parse(node.Attributes[strName].Value);

                XmlNode tabPagesNode = node.SelectSingleNode("tabPages");

                if (tabPagesNode != null)
                    editing.TabPages = ParseTabPagesEditing(tabPagesNode);

                return editing;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                else
                    throw new BTException(Localize.GetString(""));
            }
        }

        /// <summary>
        /// All four tab-page attributes are optional; parse failures become a BTException in the
        /// catch below.
        /// </summary>
        private static TabPagesEditing ParseTabPagesEditing(XmlNode node)
        {
            try
            {
                TabPagesEditing tabPagesEditing = new TabPagesEditing();

                string strName = string.Empty;

                strName = "allowDragDrop";

                if (node.Attributes[strName] != null)
                    tabPagesEditing.AllowDragDrop = bool.Parse(node.Attributes[strName].Value);

                strName = "allowRename";

                if (node.Attributes[strName] != null)
                    tabPagesEditing.AllowRename = bool.Parse(node.Attributes[strName].Value);

                strName = "minItemsInPage";

                if (node.Attributes[strName] != null)
                    tabPagesEditing.MinItemsInPage = int.Parse(node.Attributes[strName].Value);

                strName = "maxItemsInPage";

                if (node.Attributes[strName] != null)
                    tabPagesEditing.MaxItemsInPage = int.Parse(node.Attributes[strName].Value);

                return tabPagesEditing;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                else
                    throw new BTException(Localize.GetString(""));
            }
        }

        /// <summary>
        /// id, tag and tagCom on the entity element are optional. Each &lt;col&gt; child becomes
        /// one column, in document order, with Order counting from 0.
        /// </summary>
        private static GridEntityModel ParseEntityModel(XmlNode node, string dataSource, string nodeId, Boolean localizeTag)
        {
            try
            {
                GridEntityModel gridEntityColumnModel = new GridEntityModel();
                gridEntityColumnModel.NodeId = nodeId;
                gridEntityColumnModel.DataSource = dataSource;

                string strName = "id";

                if (node.Attributes[strName] != null)
                    gridEntityColumnModel.Id = node.Attributes[strName].Value;

                strName = XML_ATTRIBUTES_TAG;

                if (node.Attributes[strName] != null)
                    gridEntityColumnModel.Tag = node.Attributes[strName].Value;

                strName = XML_ATTRIBUTES_TAGCOM;

                if (node.Attributes[strName] != null)
                    gridEntityColumnModel.TagCom = node.Attributes[strName].Value;

                int order = 0;
                foreach (XmlNode colNode in node.SelectNodes("col"))
                {
                    // The entity id read above is passed as each column's EntityTypeId, so it must
                    // be assigned before the loop; when absent, columns receive the model's
                    // initial Id.
                    gridEntityColumnModel.ColumnList.Add(
                        ParseEntityColumnModel(colNode, dataSource, nodeId, gridEntityColumnModel.Id, order++, localizeTag));
                }


                return gridEntityColumnModel;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                else
                    throw new BTException(Localize.GetString(""));
            }
        }

        private static GridCellEntityModel ParseEntityColumnModel(XmlNode node, string dataSource, string nodeId, string entityModelId, int order, Boolean localizeTag)
        {
            try
            {
                // Columns are stricter than static parameters. key, leaf, type, colName and a
                // <default> child are all mandatory, and an unrecognised type is rejected instead
                // of becoming Undefined.
                GridCellEntityModel gridCellEntityModel = new GridCellEntityModel();
                gridCellEntityModel.NodeId = nodeId;
                gridCellEntityModel.EntityTypeId = entityModelId;
                gridCellEntityModel.Order = order;
                gridCellEntityModel.LocalizeTag = localizeTag;

                string ouerXMl = node.OuterXml;
                string strName = XML_DYNAMICNODES_COLUMNS_KEY;

                //param per la modifica dei valori
                if (node.Attributes[strName] != null)
                    gridCellEntityModel.Key = node.Attributes[strName].Value;
                else
                    throw new BTException(
                        string.Format(
                          Localize.GetString("err.AttributeMandatoryWithLeaf"), strName, ouerXMl));

                // Parametro obbligatorio che specifica il path dei parametri
                strName = "leaf";
                if (node.Attributes[strName] != null)
                {
                    // The full leaf is the data source and the relative leaf joined with "/":
                    // dataSource "devices" with leaf="name" gives "devices/name".
                    gridCellEntityModel.RelativeLeaf = node.Attributes[strName].Value;
                    gridCellEntityModel.DataSource = dataSource;
                    gridCellEntityModel.Leaf = string.Format("{0}/{1}", gridCellEntityModel.DataSource,
                                                              gridCellEntityModel.RelativeLeaf);
                }
                else
                    throw new BTException(Localize.GetString("err.AttributeMandatoryWithLeaf", strName, ouerXMl));

                #region type for dynamic nodes

                strName = "type";
                if (node.Attributes[strName] != null)
                {
                    gridCellEntityModel.Type = GalviVexUtility.ConvertType(node.Attributes[strName].Value);
                    if (gridCellEntityModel.Type == ModelEntityType.Undefined)
                    {
                        throw new BTException(
                            Localize.GetString("err.ColumnDataTypeNotManaged", node.Attributes[strName].Value));
                    }
                }
                else
                    throw new BTException(Localize.GetString("err.AttributeMandatoryWithLeaf", strName, ouerXMl));

                // Only List, NumericList, TagList, Plugin and NumericRange read extra structure
                // from the <col> element. There is no TrackBar case, and ParseTrackbar sets
                // properties that exist only on Parameter.
                switch (gridCellEntityModel.Type)
                {
                    case ModelEntityType.List:
                        ParseList(node, gridCellEntityModel);
                        break;
                    case ModelEntityType.NumericList:
                        ParseNumericList(node, gridCellEntityModel);
                        break;
                    case ModelEntityType.TagList:
                        ParseTagList(node, gridCellEntityModel);
                        break;
                    case ModelEntityType.Plugin:
                        ParsePlugin(node, gridCellEntityModel);
                        break;
                    case ModelEntityType.NumericRange:
                        ParseNumericRange(node, gridCellEntityModel);
                        break;
                }

                #endregion type for dynamic nodes

                strName = "colName";

                // colName becomes both the displayed Tag and the ColumnKey, so the two always
                // match for columns.
                if (node.Attributes[strName] != null)
                {
                    gridCellEntityModel.Tag = node.Attributes[strName].Value;
                    gridCellEntityModel.ColumnKey = gridCellEntityModel.Tag;
                }
                else
                    throw new BTException(
                        Localize.GetString("err.AttributeMandatoryWithLeaf", strName, ouerXMl));

                strName = "default";
                XmlNode defNode = node.SelectSingleNode("default");
                if (defNode == null)
                    throw new BTException(Localize.GetString("err.DefaultValueNodeMandatoryForDynamicNodes",
                                                             strName));
                else
                    gridCellEntityModel.DefaultValue = defNode.InnerText;

                strName = "regExp";

                if (node.Attributes[strName] != null)
                    gridCellEntityModel.RegExp = node.Attributes[strName].Value;

                strName = "regExpMsg";

                if (node.Attributes[strName] != null)
                    gridCellEntityModel.RegExpMsg = node.Attributes[strName].Value;

                strName = XML_ATTRIBUTES_TAGCOM;

                if (node.Attributes[strName] != null)
                    gridCellEntityModel.TagComm = node.Attributes[strName].Value;

                // widthType is read before width because width is required whenever the width type
                // is not Auto. For a column that gives neither attribute, the check uses whatever
                // initial WidthType GridCellEntityModel has.
                strName = XML_ATTRIBUTES_WIDTHTYPE;

                if (node.Attributes[strName] != null)
                    gridCellEntityModel.WidthType = ParseColumnWidthType(node.Attributes[strName].Value);

                strName = XML_ATTRIBUTES_WIDTH;

                // width is parsed with int.Parse, so "120" works, but "120px" or "50%" throws and
                // is reported through the catch below.
                if (node.Attributes[strName] != null)
                    gridCellEntityModel.DefaultColumnWidth = int.Parse(node.Attributes[strName].Value);
                else if(gridCellEntityModel.WidthType != ColumnWidthType.Auto)
                    throw new BTException(string.Format("Set the {0} attribute if {1} is not 'auto'",
                                                       XML_ATTRIBUTES_WIDTH,XML_ATTRIBUTES_WIDTHTYPE));

                // The current width starts equal to the configured default width.
                gridCellEntityModel.ColumnWidth = gridCellEntityModel.DefaultColumnWidth;

                return gridCellEntityModel;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                else
                    throw new BTException(Localize.GetString(""));
            }
        }

        /// <summary>
        /// Comparison is case-insensitive through ToLower: "Auto", "PX" and "%" are accepted. Any
        /// other text throws ArgumentException, which ParseEntityColumnModel's catch turns into a
        /// BTException.
        /// </summary>
        private static ColumnWidthType ParseColumnWidthType(string value)
        {
            switch (value.ToLower())
            {
                case "auto":
                    return ColumnWidthType.Auto;
                case "%":
                    return ColumnWidthType.Percentuage;
                case "px":
                    return ColumnWidthType.Fixed;
            }
            throw new ArgumentException("The width type not valid");
        }

        #region static

        /// <summary>
        /// Each &lt;image&gt; gets its id, path and name, with an empty string for any attribute
        /// that is absent. A path that is blank or only whitespace is replaced by the images
        /// element's own path, which is itself empty when missing.
        /// </summary>
        private static void ParseImages(Entities e, XmlNode rootNode, PGImagesContainer imgContainer)
        {
            XmlNode parImagesNode = rootNode.SelectSingleNode("images");
            if (parImagesNode == null)
                return;

            string defaultPath = "";
            if (parImagesNode.Attributes["path"] != null)
                defaultPath = parImagesNode.Attributes["path"].Value;

            XmlNodeList imagesNodeList = parImagesNode.SelectNodes("image");

            foreach (XmlNode imgNode in imagesNodeList)
            {
                string imgId = "";
                string imgPath = "";
                string imgName = "";

                if (imgNode.Attributes["id"] != null)
                    imgId = imgNode.Attributes["id"].Value;

                if (imgNode.Attributes["path"] != null)
                    imgPath = imgNode.Attributes["path"].Value;

                if (imgNode.Attributes["name"] != null)
                    imgName = imgNode.Attributes["name"].Value;

                if (imgPath.Trim().Equals(""))
                    imgPath = defaultPath;

                imgContainer.AddImage(imgId, imgPath, imgName);
            }
        }


        /*************************************  PARSEPLUGINS *********************************/

        internal static void ParsePlugins(XmlNode rootNode)
        {
            // Plugins are located relative to the folder of the executing assembly. Because the
            // helper is a shared static, each call replaces the plugin set seen by every later
            // ParsePlugin call, even from other files.
            var currentPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            var plugins = rootNode.SelectNodes("plugins/plugin");
            GalviVexUtility.PluginsHelper = new PluginReflectionHelper(currentPath, plugins);
        }

        #endregion //static


        /// <summary>
        /// Loads the file from disk and reads the root element's configuration flags. Each out
        /// value is first given a default, so absent attributes leave false for most flags, true
        /// for localizeTag, and "1" for selectedNode. Load failures and any non-BTException are
        /// reported as the localized ConfXmlNotValid error with the path.
        /// </summary>
        public static void InitRootNodeParameters(string xmlParametersPath, out bool isFilterable, out bool isUpdatable, out string selectedNode, out Boolean localizeTag, out Boolean linkedToBTTree, out Boolean canReorderTabs, out Boolean showHelp, out Boolean applyStyle)
        {
            // Settaggi di default
            isUpdatable = false;
            isFilterable = false;
            selectedNode = "1";
            localizeTag = true;
            linkedToBTTree = false;
            canReorderTabs = false;
            showHelp = false;
            applyStyle = false;


            // Setting XmlResolver to null stops the loader from fetching external resources, such
            // as DTDs or entities, that the file references.
            XmlDocument confXml = new XmlDocument();
            confXml.XmlResolver = null;
            try
            {
                try
                {
                    confXml.Load(xmlParametersPath);
                }
                catch(Exception ex)
                {
                    throw new BTException(Localize.GetString("err.ConfXmlNotValid", xmlParametersPath));
                }

                XmlElement xEle = confXml.DocumentElement;

                // The third argument is the value returned when the attribute is absent, so the
                // defaults assigned at the top are repeated here.
                applyStyle = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(xEle, XML_ATTRIBUTES_APPLYSTYLE, false);
                canReorderTabs = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(xEle, XML_ATTRIBUTES_CANREORDERTABS, false); 
                showHelp = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(xEle, XML_ATTRIBUTES_SHOWHELP, false);
                localizeTag = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(xEle, XML_ATTRIBUTES_LOCALIZE, true);

                //Dynamic Parameters file includes <node> element
                linkedToBTTree = xEle.SelectNodes("nodes/node").Count == 0 ? false : true;
                if (linkedToBTTree)
                {
                    selectedNode = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(xEle, XML_ATTRIBUTES_DEFAULTSELECTEDNODE, "1");
                }

                isFilterable = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(xEle, XML_ATTRIBUTES_FILTERABLE, false);
                isUpdatable = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(xEle, XML_ATTRIBUTES_UPDATABLE, false);
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                else
                    throw new BTException(Localize.GetString("err.ConfXmlNotValid", xmlParametersPath));
            }
            finally
            {
                confXml = null;
            }
        }

        /// <summary>
        /// Reads the same flags from a document already in memory. Unlike the path overload, it
        /// returns with all defaults when the document has no root element, and it does not wrap
        /// exceptions from reading attributes.
        /// </summary>
        public static void InitRootNodeParameters(XmlDocument document, out bool isFilterable, out bool isUpdatable, out string selectedNode, out Boolean localizeTag, out Boolean linkedToBTTree, out Boolean canReorderTabs, out Boolean showHelp, out Boolean applyStyle)
        {
            // Settaggi di default
            isUpdatable = false;
            isFilterable = false;
            selectedNode = "1";
            localizeTag = true;
            linkedToBTTree = false;
            canReorderTabs = false;
            showHelp = false;
            applyStyle = false;

            XmlElement xEle = document.DocumentElement;
            if (xEle == null)
                return;

            applyStyle = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(xEle, XML_ATTRIBUTES_APPLYSTYLE, false);
            canReorderTabs = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(xEle, XML_ATTRIBUTES_CANREORDERTABS, false); 
            showHelp = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(xEle, XML_ATTRIBUTES_SHOWHELP, false);
            localizeTag = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(xEle, XML_ATTRIBUTES_LOCALIZE, true);

            //Dynamic Parameters file includes <node> element
            XmlNodeList nodes = xEle.SelectNodes("nodes/node");
            // The null test and the empty test both lead to the unlinked case, so a flat document
            // keeps selectedNode at "1".
            if (nodes == null || nodes.Count == 0)
                linkedToBTTree = false;
            else
                linkedToBTTree = true;

            if (linkedToBTTree)
            {
                selectedNode = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(xEle, XML_ATTRIBUTES_DEFAULTSELECTEDNODE, "1");

            }

            isFilterable = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(xEle, XML_ATTRIBUTES_FILTERABLE, false);
            isUpdatable = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(xEle, XML_ATTRIBUTES_UPDATABLE, false);
        }
    }



}
