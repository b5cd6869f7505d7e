/*
 * Compares master and slave values item by item, but only for the items chosen by a control node.
 * The control node selects the item ids to evaluate, and the source and target values are then
 * retrieved for those ids. Each source entry is paired with the first target entry that has the
 * same Id. In conflict mode an equal pair is an error, and in dependency mode an unequal pair is
 * an error. One ValidityItem is produced for each error.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.DynamicValueDependencyRules;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;


namespace CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.ConditionedDynamicValueDependencyRules
{
    class ConditionedDynamicValueRule:  DynamicValueRule
    {
        /// <summary>
        /// Default name of the rule node's child that describes the control node.
        /// </summary>
        protected const string defaultControlLeaf = "controlLeaf";

        protected ControlNode _controlNode;

        internal ConditionedDynamicValueRule(XmlNode n, RuleType rtype, DynamicValueRuleType dynRuleType, string masterLeaf, string slaveLeaf, string controlLeaf)
            : base(n, rtype, dynRuleType, masterLeaf, slaveLeaf)
        {
            // Runs after the base constructor has parsed the master and slave paths.
            _controlNode = RuleParser.ParseControlNode(n.SelectSingleNode(controlLeaf));
        }

        internal ConditionedDynamicValueRule(XmlNode n, RuleType rtype, DynamicValueRuleType dynRuleType)
            : this(n, rtype, dynRuleType, defaultMasterLeaf, defaultSlaveLeaf, defaultControlLeaf)
        {
        }

        internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity rValue = new ProjectValidity();

            // Restricts both value lists to the ids this returns, so items outside the condition
            // are never compared.
            List<string> itemsToEvaluate = SVMUtility.RetrieveItemsToEvaluate(doc, _controlNode);

            List<DynamicValidationInfos> sourceValumesConditioned = SVMUtility.RetrieveValuesConditioned(doc, _source, itemsToEvaluate);
            List<DynamicValidationInfos> targetValumesConditioned = SVMUtility.RetrieveValuesConditioned(doc, _target, itemsToEvaluate);
            List<DynamicValidationInfos> invalidMatch = new List<DynamicValidationInfos>();

            foreach(DynamicValidationInfos sdvi in sourceValumesConditioned)
            {
                // Only the first target with a matching Id is used. A source item with no target
                // counterpart is skipped and yields no error.
                DynamicValidationInfos tdvi = targetValumesConditioned.FirstOrDefault(d => d.Id == sdvi.Id);
                if (tdvi == null)
                {
                    continue;
                }
                switch (dynamicValueRuleType)
                {
                    case DynamicValueRuleType.DynamicValueConflict:
                        // Strings are compared with ==, which checks value equality
                        // case-sensitively. For example, "10" and "10" conflict, but "A" and "a"
                        // do not.
                        if(tdvi.Value == sdvi.Value)
                        {
                            // A fresh entry is stored that keeps the target's Id and value; the
                            // value is the first message placeholder.
                            invalidMatch.Add(new DynamicValidationInfos(tdvi.Id, tdvi.Value)); 
                        }
                        break;
                    case DynamicValueRuleType.DynamicValueDependency:
                        if (tdvi.Value != sdvi.Value)
                        {
                            invalidMatch.Add(new DynamicValidationInfos(tdvi.Id, tdvi.Value)); 
                        }
                        break;
                }
            }

            foreach (DynamicValidationInfos info in invalidMatch)
            {
                string wrongLeaf = GetWrongLeaf(_target);
                ValidityItem validityItem = new ValidityItem()
                {
                    Severity = GetSeverity(),
                    ItemValidityDescription = GetErrorMessage(new string[] { info.Value, GetLeafDescription(htLeafDescription, wrongLeaf), sourceValumesConditioned.FirstOrDefault(d => d.Id == info.Id).Value }),
                    DataSource = GetWrongLeafDataSource(_target),
                    RelativeLeaf = GetWrongLeafLeaf(_target),
                    ItemId = info.Id,
                    Leaf = GetWrongLeaf(_target)
                };
                rValue.Add(validityItem);
            }

            return rValue;
        }
    }
}
