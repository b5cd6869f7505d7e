/*
 * A dynamic count rule that passes a value only when it occurs at least count times; for example,
 * count 2 with 1 occurrence fails.
 */
using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.NumerosityRules
{
    internal class DynamicMinimumWithValueRule : DynamicNumerousityRuleBase
    {
        internal DynamicMinimumWithValueRule(XmlNode node)
            : base(node, RuleType.DynamicMinimumWithValue)
        {
        }

        protected override bool CheckCount(int count, int currentCount)
        {
            return count <= currentCount;
        }        
    }
}
