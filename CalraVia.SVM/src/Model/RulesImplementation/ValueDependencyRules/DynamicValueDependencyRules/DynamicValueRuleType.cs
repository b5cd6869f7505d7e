/*
 * Dynamic value rule kinds 0 and 1, unlike RuleType's 24 and 23.
 */
namespace CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.DynamicValueDependencyRules
{
    enum DynamicValueRuleType
    {
        DynamicValueDependency = 0,
        DynamicValueConflict = 1
    }
}
