using System;
using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    /// <summary>
    /// Range rule that checks if the evaluated values are in range composed by bounds specified within the XML configuration file.
    /// </summary>
    internal class InRangeRule : RangeRule
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="node">Node contaning rule definiition.</param>
        internal InRangeRule(XmlNode node)
            : base(node, RuleType.InRange)
        {
             
        }
    }
}
