using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.DependencyRules
{
    /// <summary>
    /// InverseConflict rule.
    /// </summary>
    internal class InverseConflictRule : DependencyBaseRule
    {
        /// <summary>
        ///  Constructor.
        /// </summary>
        /// <param name="node">Normalized rule.</param>
        internal InverseConflictRule(XmlNode node)
            : base(node, RuleType.InverseConflict)
        {

        }

        /// <summary>
        /// True if masterLeaf or slaveLeaf exists.
        /// </summary>
        /// <param name="doc">Document on which execute to validaty check.</param>
        /// <param name="slaveLeaf">Slave leaft xPath to check.</param>
        /// <param name="masterLeaf">Master leaf xPath to check.</param>
        /// <returns>Check result.</returns>
        protected override bool Check(XmlDocument doc, string slaveLeaf, string masterLeaf)
        {
            if (Rule.ExistLeaf(doc,masterLeaf))
                return true;
            if (Rule.ExistLeaf(doc, slaveLeaf))
                return true;
            return false;
        }
    }
}
