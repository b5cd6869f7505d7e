/*
 * Passes when the XPath selects at most count nodes; with count 3, four selected nodes fail the
 * rule.
 */
using System;
using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.NumerosityRules
{
    internal class MaximumRule : StaticNumerousityRuleBase
    {
        internal MaximumRule(XmlNode n):base(n, RuleType.Maximum)
		{
		    ;
		}

        protected override bool Check(int count, XmlNodeList nl)
        {
            return (nl.Count <= count);
        }
    }
}
