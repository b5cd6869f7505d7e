/*
 * Conditioned rule that reports an item when the source and target values for the same selected
 * item are equal.
 */
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.DynamicValueDependencyRules;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;
using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.ConditionedDynamicValueDependencyRules
{
    class ConditionedDynamicValueConflictRule: ConditionedDynamicValueRule
    {
        /// <summary>
        /// Uses the default masterLeaf, slaveLeaf and controlLeaf children of the rule node.
        /// </summary>
        internal ConditionedDynamicValueConflictRule(XmlNode n)
            : base(n, RuleType.ConditionedDynamicValueConflict, DynamicValueRuleType.DynamicValueConflict)
        {
        }
    }
}
