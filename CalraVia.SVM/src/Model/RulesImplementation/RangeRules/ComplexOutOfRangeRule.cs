/*
 * Binds the ComplexOutOfRange rule type to ComplexRangeRule's addendum-extended bounds read from
 * the document.
 */
namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    internal class ComplexOutOfRangeRule : ComplexRangeRule
    {
        internal ComplexOutOfRangeRule(System.Xml.XmlNode n) : base(n, RuleType.ComplexOutOfRange)
        {
        }
    }
}
