using System.Xml;
using CalraVia.SVM.Parser;

namespace CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules
{
    /// <summary>
    /// Value dependency rule.
    /// </summary>
    internal class ValueDependecyRule : ValueDependencyRuleBase
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="n">Node that define the rule.</param>
        internal ValueDependecyRule(XmlNode n)
            : base(n, RuleType.ValueDependency)
        {
        }

        /// <summary>
        /// Verifies that the validated leaf esists.
        /// </summary>
        /// <param name="existValue">true if the validated leaf exist, else false.</param>
        /// <returns>Value check result.</returns>
        protected override bool Check(bool existValue)
        {
            return existValue;


        }
    }


}
