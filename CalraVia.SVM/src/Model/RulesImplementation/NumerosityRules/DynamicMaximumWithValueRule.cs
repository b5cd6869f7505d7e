/*
 * A dynamic count rule that passes a value when its number of occurrences, currentCount, does not
 * exceed the configured count.
 */
using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.NumerosityRules
{
    internal class DynamicMaximumWithValueRule : DynamicNumerousityRuleBase
    {
        internal DynamicMaximumWithValueRule(XmlNode node)
            : base(node, RuleType.DynamicMaximumWithValue)
        {
        }

        protected override bool CheckCount(int count, int currentCount)
        {
 	        return count >= currentCount;
        }
    }
}
