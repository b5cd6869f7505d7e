/*
 * Base for rules that compare values read from a master path with values read from a slave path.
 * The constructor parses both paths from children of the rule node and stores the comparison mode.
 * Validate reads both lists, lets DynamicValidationInfos.CompareList pick the offending target
 * entries according to the mode, and builds one ValidityItem per entry. Each item points at the
 * target leaf.
 */
using System.Xml;
using System.Collections.Generic;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;
using System.Collections;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.DynamicValueDependencyRules
{
    class DynamicValueRule : Rule
    {
        protected const string defaultMasterLeaf = "masterLeaf";
        protected const string defaultSlaveLeaf = "slaveLeaf";

        /// <summary>
        /// Chooses the comparison in Validate: conflict flags targets that match the source, and
        /// dependency flags targets that do not.
        /// </summary>
        protected DynamicValueRuleType dynamicValueRuleType;

        /// <summary>
        /// Parsed from the master child; its values are the reference.
        /// </summary>
        protected NodesIdentifier _source;
        /// <summary>
        /// Parsed from the slave child; each reported item points at this leaf and carries the
        /// target entry's Id.
        /// </summary>
        protected NodesIdentifier _target;

        internal DynamicValueRule(XmlNode n, RuleType rtype, DynamicValueRuleType dynRuleType, string masterLeaf, string slaveLeaf)
            : base(n, rtype)
        {
            dynamicValueRuleType = dynRuleType;
            // Both paths are parsed here, so the rule node must contain children with these names.
            _source = RuleParser.ParseNodeIdentifier(n.SelectSingleNode(masterLeaf));
            _target = RuleParser.ParseNodeIdentifier(n.SelectSingleNode(slaveLeaf));
        }

        internal DynamicValueRule(XmlNode n, RuleType rtype, DynamicValueRuleType dynRuleType)
            : this(n, rtype, dynRuleType, defaultMasterLeaf, defaultSlaveLeaf)
        {
        }

        internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity rValue = new ProjectValidity();

            List<DynamicValidationInfos> sourceValues = SVMUtility.RetrieveValues(doc, _source);
            List<DynamicValidationInfos> targetValues = SVMUtility.RetrieveValues(doc, _target);
            List<DynamicValidationInfos> invalidMatch = null;

            switch (dynamicValueRuleType)
            {
                case DynamicValueRuleType.DynamicValueConflict:
                    invalidMatch = DynamicValidationInfos.CompareList(sourceValues, targetValues, false);
                    break;
                case DynamicValueRuleType.DynamicValueDependency:
                    invalidMatch = DynamicValidationInfos.CompareList(sourceValues, targetValues, true);
                    break;
            }
            // Every item's third placeholder is this one text describing all source values, not
            // just the value that was compared.
            string sourceDescription = SVMUtility.GetListDescription(sourceValues);

            foreach (DynamicValidationInfos dvi in invalidMatch)
            {
                // Same target leaf on every pass; the item differs only in its value and ItemId.
                string wrongLeaf = GetWrongLeaf(_target);
                ValidityItem validityItem = new ValidityItem()
                {
                    Severity = GetSeverity(),
                    ItemValidityDescription = GetErrorMessage(new string[] { dvi.Value, GetLeafDescription(htLeafDescription, wrongLeaf), sourceDescription }),
                    DataSource = GetWrongLeafDataSource(_target),
                    RelativeLeaf = GetWrongLeafLeaf(_target),
                    ItemId = dvi.Id,
                    Leaf = GetWrongLeaf(_target)
                };
                rValue.Add(validityItem);
            }

            return rValue;
        }
    }
}
