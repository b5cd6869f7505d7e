using System.Collections.Generic;
using System.Xml;
using CalraVia.SVM.Parser;

namespace CalraVia.SVM.Model.RulesImplementation.NumerosityRules
{
    /// <summary>
    /// Rule that checks if the received node list count if greater or equal than the defined number of records stored within the XML configuration file.
    /// </summary>
    internal class MinimumRule : StaticNumerousityRuleBase
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="n">Node that defines the rule.</param>
        internal MinimumRule(XmlNode n)  
            : base(n,RuleType.Minimum)
        {
            
        }
       
        /// <summary>
        /// Check on node list count.
        /// </summary>
        /// <param name="count">Min or max expected.</param>
        /// <param name="nl">List of valiadted node.</param>
        /// <returns>Evaluation result.</returns>
        protected override bool Check(int count, XmlNodeList nl)
        {
            return nl.Count >= count;
        }
    }

}
