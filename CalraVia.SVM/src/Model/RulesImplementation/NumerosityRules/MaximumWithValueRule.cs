using System.Xml;
using CalraVia.SVM.Parser;

namespace CalraVia.SVM.Model.RulesImplementation.NumerosityRules
{
    /// <summary>
    /// Rule that checks if the received node list count is less or equal than the defined number of records stored within the XML configuration file, when the number of records is equal to a specified value.
    /// </summary>
    internal class MaximumWithValueRule : StaticNumerousityWithValueRuleBase
    {

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="n">Node that defines the rule.</param>
        internal MaximumWithValueRule(XmlNode n)
            : base(n, RuleType.MaximumWithValue)
        {
            
        }

        /// <summary>
        /// Check on node list count.
        /// </summary>
        /// <param name="count">Min or max expected.</param>
        /// <param name="actualCount">Actual count.</param>
        /// <returns>Evaluation result.</returns>
        protected override bool Check(int count, int actualCount)
        {
            return count >= actualCount;
        }
    }
}
