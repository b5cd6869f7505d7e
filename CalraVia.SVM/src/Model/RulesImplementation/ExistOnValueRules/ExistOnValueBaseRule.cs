/*
 * Requires a condition on a slave leaf whenever the master leaf holds a given value. The
 * constructor reads the master and slave identifiers and the masterLeafValue text. Validate
 * retrieves all master values and, if any equals that text, calls the subclass Check with the
 * slave's XPath. It returns at most one ValidityItem, and none when no master value matches.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using CalraVia.SVM.Utility;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Model;
using System.Collections;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.SVM.Model.RulesImplementation.ExistOnValueRules
{
    internal abstract class ExistOnValueBaseRule : Rule
    {
        private NodesIdentifier _slave;
        private NodesIdentifier _master;
        private string _value;

        internal ExistOnValueBaseRule(XmlNode n, RuleType rtype):base(n, rtype)
        {
            _master = RuleParser.ParseNodeIdentifier(n.SelectSingleNode("masterLeaf"));
            _slave = RuleParser.ParseNodeIdentifier(n.SelectSingleNode("slaveLeaf"));
            _value = n.SelectSingleNode("masterLeafValue").InnerText;
        }

        internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity validityItemList = new ProjectValidity();

            List<DynamicValidationInfos> masterLeafValues = SVMUtility.RetrieveValues(doc, _master);

            // string.Equals here is ordinal and case-sensitive, so "Yes" does not match "yes".
            var res = masterLeafValues.Where(info => info.Value.Equals(_value));

            // Check runs only when at least one master value matches, because && short-circuits;
            // otherwise the rule passes without examining the slave.
            if (res.Count<DynamicValidationInfos>() > 0 && !Check(doc, _slave.GetLeafXPath()))
                {
                    ValidityItem vi = new ValidityItem();
                    vi.Severity = GetSeverity();
                    // The message arguments are the slave XPath, the master XPath, and then the
                    // triggering value.
                    string[] vargs = new string[] { _slave.GetLeafXPath(), _master.GetLeafXPath(), _value };
                    vi.ItemValidityDescription = GetErrorMessage(vargs);
                    vi.Leaf = GetWrongLeaf(_slave);
                    validityItemList.Add(vi);
                }

                return validityItemList;
        }

        /// <summary>
        /// Check method
        /// </summary>
        /// <param name="doc">The xml to check</param>
        /// <param name="xPath">the xPath of the item to search</param>
        /// <returns>
        /// True if the check passed,
        /// False else.
        /// </returns>
        protected abstract bool Check(XmlDocument doc, String xPath);
    }
}
