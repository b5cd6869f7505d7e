/*
 * Binds the ComplexInRange rule type to ComplexRangeRule's addendum-aware range checks.
 */
using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    internal class ComplexInRangeRule : ComplexRangeRule
    {
        internal ComplexInRangeRule(XmlNode n) : base(n, RuleType.ComplexInRange)
        {
        }
    }
}
