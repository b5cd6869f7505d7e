/*
 * Configures the DynamicValueRule base for the conflict variant, passing DynamicValueConflict both
 * as the rule type and as the dynamic value rule type.
 */
using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.DynamicValueDependencyRules
{
    internal class DynamicValueConflictRule : DynamicValueRule
    {
        internal DynamicValueConflictRule(XmlNode n):base(n, RuleType.DynamicValueConflict, DynamicValueRuleType.DynamicValueConflict)
        {
            ;
        }
        
    }
}
