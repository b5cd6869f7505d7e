using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.DependencyRules
{
    /// <summary>
    /// Conflict rule.
    /// </summary>
    internal class ConflictRule : DependencyBaseRule
    {
        /// <summary>
        ///  Constructor.
        /// </summary>
        /// <param name="node">Normalized rule.</param>
        internal ConflictRule(XmlNode node)
            : base(node, RuleType.Conflict)
        {

        }

        /// <summary>
        /// True if masterLeaf or slaveLeaf doesn't exist.
        /// </summary>
        /// <param name="doc">Document on which execute to validaty check.</param>
        /// <param name="slaveLeaf">Slave leaft xPath to check.</param>
        /// <param name="masterLeaf">Master leaf xPath to check.</param>
        /// <returns>Check result.</returns>
        protected override bool Check(XmlDocument doc, string slaveLeaf, string masterLeaf)
        {
            if (!Rule.ExistLeaf(doc, masterLeaf))
                return true;
            if (!Rule.ExistLeaf(doc, slaveLeaf))
                return true;
            return false;
        }
    }
}
