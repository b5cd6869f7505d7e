/*
 * Conditioned rule that reports an item when the source and target values for the same selected
 * item differ. A second constructor lets a subclass use other leaf names and its own RuleType.
 */
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.DynamicValueDependencyRules;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;
using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.ConditionedDynamicValueDependencyRules
{
    class ConditionedDynamicValueDependencyRule : ConditionedDynamicValueRule
    {
        internal ConditionedDynamicValueDependencyRule(XmlNode n)
            : base(n, RuleType.ConditionedDynamicValueDependency, DynamicValueRuleType.DynamicValueDependency)
        {
        }

        /// <summary>
        /// Lets a derived rule read its master, slave and control paths from differently named
        /// children while keeping the dependency comparison.
        /// </summary>
        internal ConditionedDynamicValueDependencyRule(XmlNode n, string masterLeaf, string slaveLeaf, string controlLeaf, RuleType rType)
            : base(n, rType, DynamicValueRuleType.DynamicValueDependency, masterLeaf, slaveLeaf, controlLeaf)
        {
        }

    }
}
