using System.Xml;
using CalraVia.SVM.Parser;

namespace CalraVia.SVM.Model.RulesImplementation.NumerosityRules
{
    /// <summary>
    /// Rule that checks if the received node list count is greater or equal than the defined number of records stored within the XML configuration file, when the number of records is equal to a specified value.
    /// </summary>
    internal class MinimumWithValueRule : StaticNumerousityWithValueRuleBase
    {
        
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="node">Node that defines the rule.</param>
        internal MinimumWithValueRule(XmlNode node)
            : base(node, RuleType.MinimumWithValue)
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
            return count <= actualCount;
        }

    }

}
