/*
 * Common base for count rules. The constructor parses the target leaf identifier from the leaf
 * child and the limit from the count child, and subclasses share them as _leaf and _count.
 */
using System;
using System.Text;
using System.Xml;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Localization;
using CalraVia.SVM.Utility;
using CalraVia.SVM.Model;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.Core.Exceptions;

namespace CalraVia.SVM.Model.RulesImplementation.NumerosityRules
{
    internal abstract class NumerousityRuleBase : Rule
    {
        protected NodesIdentifier _leaf;
	    protected int _count;

        internal NumerousityRuleBase(XmlNode node, RuleType rtype)
            : base(node, rtype)
        {
            _leaf = RuleParser.ParseNodeIdentifier(node.SelectSingleNode("leaf"));

            string countSR = node.SelectSingleNode("count").InnerText;

            // A non-integer count such as "two" aborts construction with a BTException whose
            // message receives the field name and the raw text.
            if (!Int32.TryParse(countSR, out _count))
            {
                throw new BTException(string.Format(Localize.GetString("SVM.Messages.Numeric"), "count", countSR));
            }
        }
    }
}
