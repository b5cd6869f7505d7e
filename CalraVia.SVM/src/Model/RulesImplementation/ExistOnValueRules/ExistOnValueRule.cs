using System.Xml;
using CalraVia.SVM.Parser;

namespace CalraVia.SVM.Model.RulesImplementation.ExistOnValueRules
{
      /// <summary>
    /// Exist On Value rule.
    /// </summary>
    internal class ExistOnValueRule : ExistOnValueBaseRule
    {
         /// <summary>
        ///  Constructor.
        /// </summary>
        /// <param name="n">node that defines rule.</param>
        internal ExistOnValueRule(XmlNode n)
            : base(n, RuleType.ExistOnValue)
        {
        }

        /// <summary>
        /// Checks that the leaf exists.
        /// </summary>
        /// <param name="doc">Document on which execute to validaty check.</param>
        /// <param name="xPath">Leaf xPath to check.</param>
        /// <returns>Check result.</returns>
        protected override bool Check(XmlDocument doc, string xPath)
        {
            return Rule.ExistLeaf(doc, xPath);
        }
    }
}
