/*
 * Loads an XML configuration file, selects each rule element under the root rules element, and
 * turns it into a Rule through RuleFactory according to its name attribute. It also provides the
 * static helpers that rule classes call while building themselves from their definition node.
 * ParseNodeIdentifier turns a sub-element's attributes into a NodesIdentifier, and
 * ParseNodesIdentifierForAddressOverlap builds the punctual or bounded address sources.
 * ParseSeverity maps text to a Severity, and ParseControlNode checks and fills a ControlNode.
 * Errors are funnelled into BTException: an existing BTException is rethrown as it is, and any
 * other exception becomes a localized message carrying the file name or the offending node's XML.
 * The class holds only constants and static methods, so calls share no state.
 */
using System;
using System.IO;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Factory;
using CalraVia.SVM.Localization;
using CalraVia.SVM.Model.RulesImplementation;
using CalraVia.SVM.Utility;
using System.Collections.Generic;
using calravia.common.SVM.src.utility;

namespace CalraVia.SVM.Parser
{
    /// <summary>
    /// Parser for configuration file.
    /// </summary>
    internal class RuleParser
    {
        // tag
        /// <summary>
        /// Base address xml node name.
        /// </summary>
        private const string _baseAddressLeaf = "baseAddress";
        /// <summary>
        /// Lower bound xml node name.
        /// </summary>
        private const string _lowerBoundLeaf = "lowerBound";
        /// <summary>
        /// Upper bound xml node name.
        /// </summary>
        private const string _upperBoundLeaf = "upperBound";
        /// <summary>
        /// Single xml node name.
        /// </summary>
        private const string _isSingleLeaf = "isSingle";
        /// <summary>
        /// Leaf xml node name.
        /// </summary>
        private const string _leaf = "leaf";
        /// <summary>
        /// Warning value.
        /// </summary>
        private const string _warning = "warning";
        /// <summary>
        /// Blocking value.
        /// </summary>
        private const string _blocking = "blocking";
        /// <summary>
        /// Error value.
        /// </summary>
        private const string _error = "error";
        /// <summary>
        /// Name Attribute XmlNode name..
        /// </summary>
        private const string _nameAttribute = "name";
        /// <summary>
        /// datasource Attribute XmlNode name..
        /// </summary>
        private const string _dataSourceAttribute = "dataSource";

        /// <summary>
        ///  Root node of XML contaning rules.
        /// </summary>
        private const string _rootNode = "rules";
        /// <summary>
        /// Node that contains rule definition.
        /// </summary>
        private const string _ruleNode = "rule";
    
        /// <summary>
        /// Attribute node name.
        /// </summary>
        private const string _attribute = "attribute";
        /// <summary>
        /// Mode attribute name.
        /// </summary>
        private const string _modeAttribute = "mode";
        /// <summary>
        /// Operator attribute name.
        /// </summary>
        private const string _operatorAttribute = "op";
        /// <summary>
        /// Compare xmlnodename.
        /// </summary>
        private const string _compareLeaf = "compare";
        /// <summary>
        /// Operator attribute name.
        /// </summary>
        private const string _valueLeaf = "value";
      

        #region constructor

        /// <summary>
        /// Parses validation rules contained in the configuration document.
        /// </summary>
        /// <param name="confXml">Configuration document to parse.</param>
        /// <returns>List of Rule.</returns>
        private static List<Rule> ParseRules(XmlDocument confXml)
        {
            // The result is an empty list, never null, when the document is null or holds no rule
            // elements.
            var rules = new List<Rule>();

            if (confXml == null) return rules;

            // With the constants this formats to the relative XPath "rules/rule", so only rule
            // elements directly under a root rules element are picked up.
            var nodes = confXml.SelectNodes(string.Format("{0}/{1}", _rootNode, _ruleNode));
            if (nodes == null || nodes.Count == 0) return rules;
            
            foreach (XmlNode node in nodes)
            {
                try
                {
                    // The name attribute chooses the concrete rule class, so a rule without it
                    // cannot be built and is reported with the attribute name.
                    if (node.Attributes[_nameAttribute] == null)
                    {
                        throw new BTException(string.Format(Localize.GetString("err.RuleNodeAttributeMandatory"), _nameAttribute));
                    }

                    var ruleType = node.Attributes[_nameAttribute].Value;
                    var factory = new RuleFactory();
                    // The whole rule element is handed over, so the rule's own constructor reads
                    // its child nodes and attributes from it.
                    var rule = factory.GetRule(ruleType, node);
                    rules.Add(rule);
                }
                catch (Exception e)
                {
                    // Any exception that is not a BTException, raised by the factory or a rule
                    // constructor, is replaced by err.RuleNodeNotValid with the node's outer XML.
                    // The first failing rule stops the loop, so no partial list is returned.
                    throw e is BTException ? e : new BTException(string.Format(Localize.GetString("err.RuleNodeNotValid"), node.OuterXml));
                }
            }
            return rules;
        }

        #endregion

        /// <summary>
        /// Parses validation rules contained in configuration file.
        /// </summary>
        /// <param name="xmlFileName">Configuration file to parse.</param>
        /// <returns>List of Rule.</returns>
        internal static List<Rule> ParseRules(string xmlFileName)
        {
            // A null or empty file name yields null, whereas the private overload returns an empty
            // list for a null document, so callers must handle both outcomes.
            if (string.IsNullOrEmpty(xmlFileName))
            {
                return null;
            }

            var doc = new XmlDocument();
            try
            {
                // A missing file raises its own BTException naming the path, and the catch below
                // passes that exception through unchanged.
                if (!File.Exists(xmlFileName))
                {
                    throw new BTException(string.Format( Localize.GetString("err.ConfXmlNotFound"),xmlFileName));
                }
                // Load failures such as malformed XML or unreadable files are not BTException, so
                // the catch reports them as err.ConfXmlNotValid with the file name.
                doc.Load(xmlFileName);
                return ParseRules(doc);
            }
            catch (Exception e)
            {
                if (e is BTException) throw e;
                throw new BTException(string.Format(Localize.GetString("err.ConfXmlNotValid"), xmlFileName));
            }
            finally
            {
                doc = null;
            }
        }
        /// <summary>
        /// Parses node identifier from node.
        /// </summary>
        /// <param name="node">to parse.</param>
        /// <returns>Identifier.</returns>
        internal static NodesIdentifier ParseNodeIdentifier(XmlNode node)
        {
            // Uses "leaf" as the attribute holding the path and adds no code base prefix.
            return ParseNodeIdentifier(node, _leaf);
        }

        /// <summary>
        /// Parses node identifier from node on the basis of leafNode name.
        /// </summary>
        /// <param name="node">to parse.</param>
        /// <param name="leafNode">name of leafnode identified by descripted node to parse.</param>
        /// <returns>Identifier.</returns>
        internal static NodesIdentifier ParseNodeIdentifier(XmlNode node, string leafNode)
        {
            return ParseNodeIdentifier(node, leafNode, null);
        }

        /// <summary>
        /// Parses node identifier from node on the basis of leafNode name.
        /// </summary>
        /// <param name="node">to parse.</param>
        /// <param name="leafNode">name of leafnode identified by descripted node to parse.</param>
        /// <param name="codeBaseXPath">Operational code xpath local to project.</param>
        /// <returns>Identifier.</returns>
        internal static NodesIdentifier ParseNodeIdentifier(XmlNode node, string leafNode, string codeBaseXPath)
        {
            try
            {
                // A missing leaf attribute means there is no identifier, so null is returned.
                // ParseNodesIdentifierForAddressOverlap relies on this null to choose between the
                // bounded and punctual forms.
                if (node.Attributes[leafNode] == null)
                {
                    return null;
                }

             

                // For example, a codeBaseXPath of "code" gives the prefix "code/", and null or
                // empty gives no prefix at all.
                string operationalCodeBaseXPath = string.IsNullOrEmpty(codeBaseXPath) ? string.Empty : string.Format("{0}/",codeBaseXPath);

                bool isDataSource = false;
                var nid = new NodesIdentifier();
                // When a dataSource attribute is present, the prefix goes on the data source path,
                // and Leaf is left unprefixed further down.
                if (node.Attributes[_dataSourceAttribute] != null)
                {
                    isDataSource = true;
                    // The DataSource, Start and End setters each rebuild the expression returned
                    // by GetWrongAttribute from the fields as they stand at that moment, so the
                    // order of these assignments affects that expression.
                    nid.DataSource = string.Format("{0}{1}", operationalCodeBaseXPath, node.Attributes[_dataSourceAttribute].Value);
                    
                }
                if (node.Attributes["start"] != null)
	            {
		             // Int32.Parse throws on a non-numeric start or end, and the catch reports
		             // that as err.RuleNodeNotValid.
		             nid.Start = Int32.Parse(node.Attributes["start"].Value);
	            }

                if (node.Attributes["end"] != null)
	            {
                    nid.End = Int32.Parse(node.Attributes["end"].Value);
	            }

                if (node.Attributes["itemLeaf"] != null)
	            {
		             nid.Item =  node.Attributes["itemLeaf"].Value;
	            }

                if (node.Attributes[_attribute] != null)
                {
                    nid.Attribute = node.Attributes[_attribute].Value;
                }

                // The direction defaults to FromStartToEnd. Only a subFromEnd value that parses as
                // true switches it, and an unparsable value is silently ignored, unlike useTab
                // below.
                nid.SubstringOperationDirection = SubstringOperation.FromStartToEnd;
                bool fromEnd;
                if (node.Attributes["subFromEnd"] != null && bool.TryParse(node.Attributes["subFromEnd"].Value,out fromEnd))
	            {
                     if(fromEnd) nid.SubstringOperationDirection = SubstringOperation.FromEndToStart;		 
	            }

                if (node.Attributes["useTab"] != null)
                {
                    // bool.Parse accepts only true or false, in any letter case; any other text
                    // throws and is reported as err.RuleNodeNotValid.
                    nid.UseTab = bool.Parse(node.Attributes["useTab"].Value);
                }

                string leaf = node.Attributes[leafNode].Value;
               
                // The code base prefix goes on the leaf only when there is no data source, because
                // in that case the data source path already carries it. For example, with prefix
                // "code/" and leaf "a/b" and no data source, Leaf becomes "code/a/b".
                nid.Leaf = isDataSource ? leaf : string.Format("{0}{1}",operationalCodeBaseXPath ,leaf);
                // Each additionalInfo child adds one AdditionalInfo. Its type comes from
                // TypeParser, where "item" in any case gives Item and any other text gives
                // Undefined.
                var list = node.SelectNodes("additionalInfo");
                AdditionalInfo ai;

                if (list != null && list.Count != 0)
                {
                    foreach (XmlNode n in list)
                    {
                        ai = new AdditionalInfo();
                        if (n.Attributes["type"] != null) ai.InfoType = AdditionalInfo.TypeParser(n.Attributes["type"].Value);
                        if (n.Attributes[_nameAttribute] != null) ai.ElementName = n.Attributes[_nameAttribute].Value;
                        nid.AdditionalInfos.Add(ai);
                    }
                }
                else if (isDataSource)
                {
                    // With a data source but no additionalInfo children, one default
                    // AdditionalInfo is added, with type Undefined and a null element name. So
                    // data-source identifiers always have at least one entry.
                    nid.AdditionalInfos.Add(new AdditionalInfo());
                }

                return nid;
            }
            catch (Exception e)
            {
                if (e is BTException) throw e;
                // Unlike the other wrappers, this passes the outer XML to Localize.GetString as a
                // second argument instead of using string.Format.
                throw new BTException(Localize.GetString("err.RuleNodeNotValid", node.OuterXml));
            }
        }

        /// <summary>
        /// Parses node identifier for Addres Overlap from node.
        /// </summary>
        /// <param name="node">to parse.</param>
        /// <returns>Identifier.</returns>
        internal static NodesIdentifierForAddressOverlap ParseNodesIdentifierForAddressOverlap(XmlNode node)
        {
            return ParseNodesIdentifierForAddressOverlap(node, null);
        }

        /// <summary>
        /// Parses node identifier for Addres Overlap from node.
        /// </summary>
        /// <param name="node">to parse.</param>
        /// <param name="codeBaseXPath">Operational code xpath local to project.</param>
        /// <returns>Identifier.</returns>
        internal static NodesIdentifierForAddressOverlap ParseNodesIdentifierForAddressOverlap(XmlNode node, string codeBaseXPath)
        {
            // Non-element nodes, such as text or comments, yield null before any attributes are
            // read.
            if (node.NodeType != XmlNodeType.Element)
            {
                return null;
            }
           
            // The baseAddress attribute is kept as an XPath string without the code base prefix.
            // It is evaluated later against the validated document, and when it is absent the base
            // address is 0.
            string baseAdressLeaf = node.Attributes[_baseAddressLeaf] == null ? null : node.Attributes[_baseAddressLeaf].Value;
            
            // The presence of a lowerBound attribute selects the bounded form. For example,
            // lowerBound="a" upperBound="b" gives a bounded pair, while only leaf="x" gives a
            // punctual source.
            var lowerBoundNode = ParseNodeIdentifier(node, _lowerBoundLeaf, codeBaseXPath);

            if (lowerBoundNode == null)
            {
                // In the punctual form the leaf attribute is the address source, and the upper
                // bound and isSingle identifiers are left null.
                return new NodesIdentifierForAddressOverlap(ParseNodeIdentifier(node, _leaf, codeBaseXPath), baseAdressLeaf);
            }

            // upperBound and isSingle are both optional, and each one is null when its attribute
            // is missing.
            var upperBoundNode = ParseNodeIdentifier(node, _upperBoundLeaf, codeBaseXPath);
            var isSingleNode = ParseNodeIdentifier(node, _isSingleLeaf, codeBaseXPath);

            return new NodesIdentifierForAddressOverlap(lowerBoundNode, upperBoundNode, isSingleNode, baseAdressLeaf);

        }

        /// <summary>
        /// Parses severity.
        /// </summary>
        /// <param name="severity">to parse.</param>
        /// <returns>Severity.</returns>
        internal static Severity ParseSeverity(string severity)
        {

            // The match ignores letter case, so "Warning" and "WARNING" both give Warning, and any
            // unrecognised text falls through to Generic.
            switch (severity.ToLower())
            {
                case RuleParser._warning:
                    return Severity.Warning;
                case RuleParser._blocking:
                    return Severity.Blocking;
                case RuleParser._error:
                    return Severity.Error;
            }


            return Severity.Generic;
        }

        /// <summary>
        /// Parses control node from node.
        /// </summary>
        /// <param name="node">to parse.</param>
        /// <returns>ControlNode.</returns>
        internal static ControlNode ParseControlNode(XmlNode node)
        {
            try
            {
                // A null node, or one with no attributes, means no control node is configured, so
                // null is returned instead of an error.
                if (node == null || node.Attributes.Count == 0)
                {
                    return null;
                }

                // dataSource and leaf are both mandatory and must be non-empty; the values are
                // copied without any code base prefix.
                if (node.Attributes[_dataSourceAttribute] == null || string.IsNullOrEmpty(node.Attributes[_dataSourceAttribute].InnerText) ||
                    node.Attributes[_leaf] == null || string.IsNullOrEmpty(node.Attributes[_leaf].InnerText))
                {
                    throw new BTException(Localize.GetString("err.ControlNodeNotValid", node.OuterXml));
                }

                var controlNode = new ControlNode();
                controlNode.DataSource = node.Attributes[_dataSourceAttribute].InnerText;
                controlNode.Leaf = node.Attributes[_leaf].InnerText;

                // The attribute is optional, and an empty value is treated as absent.
                if (node.Attributes[_attribute] != null && !string.IsNullOrEmpty(node.Attributes[_attribute].InnerText))
                {
                    controlNode.Attribute = node.Attributes[_attribute].InnerText;
                }

                // Mode is optional, but once it is given the op attribute becomes mandatory.
                if (node.Attributes[_modeAttribute] != null && !string.IsNullOrEmpty(node.Attributes[_modeAttribute].InnerText))
                {
                    controlNode.Mode = node.Attributes[_modeAttribute].InnerText;

                    if (node.Attributes[_operatorAttribute] == null || string.IsNullOrEmpty(node.Attributes[_operatorAttribute].InnerText))
                    {
                        throw new BTException(Localize.GetString("err.ControlNodeNotValid", node.OuterXml));
                    }
                    controlNode.Operator = node.Attributes[_operatorAttribute].InnerText;
                }

                // The compare and value child elements are both mandatory and must have non-empty
                // text.
                var child = node.SelectSingleNode(_compareLeaf);
                if (child == null || string.IsNullOrEmpty(child.InnerText))
                {
                    throw new BTException(Localize.GetString("err.ControlNodeNotValid", node.OuterXml));
                }
                controlNode.Compare = child.InnerText;

                child = node.SelectSingleNode(_valueLeaf);
                if (child == null || string.IsNullOrEmpty(child.InnerText))
                {
                    throw new BTException(Localize.GetString("err.ControlNodeNotValid", node.OuterXml));
                }

                // Convert.ToInt32 turns "12" into 12 but throws on text such as "1.5" or on values
                // outside the Int32 range; the catch reports these as err.ControlNodeNotValid.
                controlNode.Value = Convert.ToInt32(child.InnerText);

               
                return controlNode;
            }
            catch (Exception e)
            {
                // BTExceptions raised by the checks above pass through, and anything else is
                // wrapped with the node's outer XML.
                if (e is BTException) throw e;
                throw new BTException(Localize.GetString("err.ControlNodeNotValid", node.OuterXml));
            }
        }
    }
}
