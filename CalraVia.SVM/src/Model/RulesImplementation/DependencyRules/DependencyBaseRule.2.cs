using System.Collections;
using System.Xml;

using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Localization;
using CalraVia.SVM.Utility;

namespace CalraVia.SVM.Model.RulesImplementation.DependencyRules
{
    /// <summary>
    /// Base class for dependency rule.
    /// </summary>
    internal class DependencyBaseRule : Rule
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="node">Normalized rule.</param>
        /// <param name="ruleType">Specific rule type.</param>
        internal DependencyBaseRule(XmlNode node, RuleType ruleType)
            : base(node, ruleType)
        {

        }

        /// <summary>
        /// Check method.
        /// </summary>
        /// <param name="doc">Document on which execute to validaty check.</param>
        /// <param name="slaveLeaf">Slave leaft xPath to check.</param>
        /// <param name="masterLeaf">Master leaf xPath to check.</param>
        /// <returns>Check result.</returns>
        protected virtual bool Check(XmlDocument doc, string slaveLeaf, string masterLeaf)
        {
            return true;
        }

        /// <summary>
        /// Check method.
        /// </summary>
        /// <param name="doc">Document on which execute to validaty check.</param>
        /// <param name="slaveNodes">Slave leaft xPath to check.</param>
        /// <param name="masterNodes">Master leaf xPath to check.</param>
        /// <param name="htLeafDescription">Leaf description.</param>
        /// <returns>Check result.</returns>
        private  ProjectValidity Check(XmlDocument doc, XmlNodeList slaveNodes, XmlNodeList masterNodes, Hashtable htLeafDescription)
        {
            var result = new ProjectValidity();

            foreach (XmlNode masterNode in masterNodes)
            {
                string masterLeaf = masterNode.SelectSingleNode(_leafValues.Leaf).InnerText;
                foreach (XmlNode slaveNode in slaveNodes)
                {
                    string slaveLeaf = slaveNode.SelectSingleNode(_leafValues.Leaf).InnerText;
                    if (!Check(doc, slaveLeaf, masterLeaf))
                    {
                        var wrongItem = new ValidityItem { Severity = GetSeverity() };

                        var wrongLeaf = GetWrongLeafFromItem(slaveNode);

                        var args = GetErrorMessageArgs(wrongLeaf, htLeafDescription);
                        wrongItem.ItemValidityDescription = GetErrorMessage(args);
                        wrongItem.DataSource = GetWrongLeafDataSource();
                        wrongItem.RelativeLeaf = GetWrongLeafLeaf();
                        wrongItem.ItemId = GetLeafAttributeFromItem(slaveNode);
                        wrongItem.Leaf = wrongLeaf;
                    
                        result.Add(wrongItem);
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Validates regist on the receieved document.
        /// </summary>
        /// <param name="doc">Document to check.</param>
        /// <param name="htLeafDescription">Description of wrong xPath.</param>
        /// <returns>ProjectValidity.</returns>
        internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            var slaveNodes = SVMUtility.RetrieveNodeList(doc, _leafValues);
            var masterNodes = SVMUtility.RetrieveNodeList(doc, _leafValues2);

            return Check(doc, slaveNodes, masterNodes, htLeafDescription);
        }
    }
}
