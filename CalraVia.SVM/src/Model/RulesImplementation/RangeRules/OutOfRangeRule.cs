using System;
using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    /// <summary>
    /// Range rule that checks if the evaluated values are out of range composed by bounds specified within the XML configuration file.
    /// </summary>
    internal class OutOfRangeRule : RangeRule
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="node">Node contaning rule definiition.</param>
        internal OutOfRangeRule(XmlNode node)
            : base(node, RuleType.OutOfRange)
        {
            
        }

       
    }
}
