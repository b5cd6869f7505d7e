/*
 * Checks a fixed pair of values: wherever the master leaf holds the configured master value, it
 * looks for the configured slave value on the slave leaf of the same item. For each such master
 * entry, Validate asks Check whether the presence or absence of that slave value is acceptable.
 * When Check returns false, it adds one item that points at the slave leaf and carries the master
 * entry's Id. Here Check always returns true, so no item is produced unless a subclass overrides
 * it.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Xml;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;
using System.Linq;



namespace CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules
{
    class ValueDependencyRuleBase: Rule
    {
        private NodesIdentifier _slave;
        private NodesIdentifier _master;

        /// <summary>
        /// Expected texts read once from the rule definition and compared with Equals, which is
        /// case-sensitive.
        /// </summary>
        private string _slaveLeafValue;
        private string _masterLeafValue;

        internal ValueDependencyRuleBase(XmlNode node, RuleType rtype) : base(node, rtype)
        {
            _slave = RuleParser.ParseNodeIdentifier(node.SelectSingleNode("slaveLeaf"));
            _master = RuleParser.ParseNodeIdentifier(node.SelectSingleNode("masterLeaf"));
            // InnerText is read straight from SelectSingleNode, so a rule node without
            // slaveLeafValue or masterLeafValue children throws a NullReferenceException.
            _slaveLeafValue = node.SelectSingleNode("slaveLeafValue").InnerText;
            _masterLeafValue = node.SelectSingleNode("masterLeafValue").InnerText;
        }

        internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity projectValidity = new ProjectValidity();

            List<DynamicValidationInfos> infosList = SVMUtility.RetrieveValues(doc, _slave);
            List<DynamicValidationInfos> masterList = SVMUtility.RetrieveValues(doc, _master);

            foreach (DynamicValidationInfos dvi in masterList)
            {
                // Master entries holding any other value are ignored. For example, with
                // masterLeafValue "1", an entry with value "0" is never checked.
                if (dvi.Value.Equals(_masterLeafValue))
                {
                    bool existValue = ExistInfoWithIDAndValue(infosList, dvi.Id, _slaveLeafValue);

                    // existValue tells whether the slave value is present for this item; the
                    // override of Check decides whether that is an error.
                    if (!Check(existValue))
                    {
                        ValidityItem vi = new ValidityItem();
                        vi.Severity = GetSeverity();
                        // The message text is the same for every failing item; only ItemId
                        // differs.
                        string[] args = GetErrorMessageArgs(htLeafDescription);
                        vi.ItemValidityDescription = GetErrorMessage(args);

                        vi.Leaf = GetWrongLeaf(_slave);
                        vi.DataSource = GetWrongLeafDataSource(_slave);
                        vi.RelativeLeaf = GetWrongLeafLeaf(_slave);
                        vi.ItemId = dvi.Id;

                        projectValidity.Add(vi);
                    }
                }

            }

            return projectValidity;
        }

        /// <summary>
        /// Placeholder order: 0 slave leaf description, 1 expected slave value, 2 master leaf
        /// description, 3 expected master value.
        /// </summary>
        protected string[] GetErrorMessageArgs(Hashtable htLeafDescription)
        {
            return new string[]
            {
                GetLeafDescription(htLeafDescription,_slave.GetWrongLeaf()),
                _slaveLeafValue,
                GetLeafDescription(htLeafDescription,_master.GetWrongLeaf()), 
                _masterLeafValue
            };
        }

        /// <summary>
        /// With a null id, any entry with the value matches, whatever its Id. Otherwise both Id and
        /// value must match. Any match counts as true.
        /// </summary>
        private bool ExistInfoWithIDAndValue(List<DynamicValidationInfos> l, string id, string value)
        {
            if (id == null)
            {
                IEnumerable<DynamicValidationInfos> d = l.Where(info => info.Value.Equals(value));
                return d.Count() > 0;
            }
            else
            {
                IEnumerable<DynamicValidationInfos> d = l.Where(info => id.Equals(info.Id) && info.Value.Equals(value));
                return d.Count() > 0;
            }
        }

        /// <summary>
        /// Override point: returning false for a given existValue turns that case into an error.
        /// The base returns true, so it reports nothing.
        /// </summary>
        protected virtual bool Check(bool existValue)
        {
            return true;
        }
    }
}
