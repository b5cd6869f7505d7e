/*
 * Range rule kinds: InRange is 0 and OutOfRange is 1, unlike RuleType's 18 and 19.
 */
namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    enum RangeRuleType
    {
        InRange = 0,
        OutOfRange = 1
    }
}
