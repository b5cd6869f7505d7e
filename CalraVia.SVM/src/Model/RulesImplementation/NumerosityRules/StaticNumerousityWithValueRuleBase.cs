using System;
using System.Collections;
using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.NumerosityRules
{
    /// <summary>
    /// Class to manage StaticNumerousityWithValueRuleBase rule.
    /// This class does a count of items that have specified value
    /// ad to accept or not the number they have have to be included
    /// in a minimum or maximum range.
    /// </summary>
    internal abstract class StaticNumerousityWithValueRuleBase : StaticNumerousityRuleBase
    {
        private String _compareValue;
        private int _numberOfOccurrencies;

        internal StaticNumerousityWithValueRuleBase(XmlNode node, RuleType rtype)
            : base(node, rtype)
        {
            _compareValue = node.SelectSingleNode("value").InnerText;
        }

        protected override bool Check(int count, XmlNodeList nl)
        {
            _numberOfOccurrencies = 0;

            foreach (XmlNode n in nl)
            {
                if (n.InnerXml.Equals(_compareValue))
                {
                    _numberOfOccurrencies++;
                }
            }

            return Check(count, _numberOfOccurrencies);
        }

        /// <summary>
        /// Function to check the count of items.
        /// </summary>
        /// <param name="count">The items count</param>
        /// <param name="actualCount">The occurrences number of items</param>
        /// <returns>True it the check pass, false else.</returns>
        protected abstract bool Check(int count, int actualCount);

        protected override string[] GetErrorMessageParams(Hashtable htLeafDescription, XmlNodeList nl)
        {
            return new string[] {
                GetLeafDescription(htLeafDescription,_leaf.GetWrongLeaf()),
                _count.ToString(), 
                _numberOfOccurrencies.ToString(), 
                _compareValue 
            };
        }
    }
}
