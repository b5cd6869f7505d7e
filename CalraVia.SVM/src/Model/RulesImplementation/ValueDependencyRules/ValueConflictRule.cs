using System.Xml;
using CalraVia.SVM.Parser;

namespace CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules
{
    /// <summary>
    /// Value Conflict rule.
    /// </summary>
    internal class ValueConflictRule : ValueDependencyRuleBase
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="n">Node that define the rule.</param>
        internal ValueConflictRule(XmlNode n)
            : base(n, RuleType.ValueConflict)
        {
        }

        /// <summary>
        /// Verifies that the validated leaf do not exist.
        /// </summary>
        /// <param name="existValue">true if the validated leaf exist, else false.</param>
        /// <returns>Value check result.</returns>
        protected override bool Check(bool existValue)
        {
            return !existValue;
        }
    }

}
