using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    /// <summary>
    /// Exclusion rule.
    /// </summary>
    internal class ExclusionRule : ExclusionInclusionRuleBase
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="n">Node that defines the rule.</param>
        internal ExclusionRule(XmlNode n)
            : base(n, RuleType.Exclusion)
        {
        }
    }
}
