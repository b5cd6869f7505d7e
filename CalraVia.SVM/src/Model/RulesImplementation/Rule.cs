using System.Collections;
using System.Collections.Generic;
using System.Xml;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Localization;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;

namespace CalraVia.SVM.Model.RulesImplementation
{
    /// <summary>
    /// Base of the validation rules.
    /// The rule node carries, beside its name, the attributes "severity" (warning, error, blocking; anything else is generic)
    /// and "message" (key of the error message, formatted with the arguments that each rule gives).
    /// </summary>
    internal class Rule
    {
        #region const

        private const string _severityAttribute = "severity";
        private const string _messageAttribute = "message";

        #endregion

        #region var

        private readonly Severity _severity;
        private readonly string _messageKey;

        #endregion

        #region constructor

        internal Rule(XmlNode node, RuleType ruleType)
        {
            _severity = RuleParser.ParseSeverity(node.Attributes[_severityAttribute].Value);
            _messageKey = node.Attributes[_messageAttribute].Value;
        }

        #endregion

        #region methods

        /// <summary>
        /// Validates the document; the base rule finds nothing to report.
        /// </summary>
        /// <param name="doc">Document to check.</param>
        /// <param name="htLeafDescription">Description of the leaves (leaf xPath → label).</param>
        internal virtual ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            return new ProjectValidity();
        }

        internal Severity GetSeverity()
        {
            return _severity;
        }

        /// <summary>
        /// The rule's message in the current language, formatted with the given arguments.
        /// </summary>
        internal string GetErrorMessage(string[] args)
        {
            return string.Format(Localize.GetString(_messageKey), args);
        }

        internal string GetWrongLeaf(NodesIdentifier nid)
        {
            return nid.GetWrongLeaf();
        }

        internal string GetWrongLeafDataSource(NodesIdentifier nid)
        {
            return nid.DataSource;
        }

        internal string GetWrongLeafLeaf(NodesIdentifier nid)
        {
            return nid.Leaf;
        }

        /// <summary>
        /// Bound read from the document for the item with the given id; 0 if there is none or it is not a number.
        /// </summary>
        internal ulong GetBound(string id, List<DynamicValidationInfos> bounds)
        {
            DynamicValidationInfos info = DynamicValidationInfos.GetSingleValidationInfoById(id, bounds);
            ulong bound;
            if (info == null || !ulong.TryParse(info.Value, out bound))
                return 0;
            return bound;
        }

        /// <summary>
        /// Label of the leaf, or the leaf itself when it has none.
        /// </summary>
        internal static string GetLeafDescription(Hashtable htLeafDescription, string leaf)
        {
            if (htLeafDescription == null || leaf == null || !htLeafDescription.ContainsKey(leaf))
                return leaf;
            return htLeafDescription[leaf].ToString();
        }

        internal static bool ExistLeaf(XmlDocument doc, string xPath)
        {
            return doc.SelectSingleNode(xPath) != null;
        }

        #endregion
    }
}
