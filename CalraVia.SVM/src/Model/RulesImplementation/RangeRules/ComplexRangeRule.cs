using System;
using System.Collections.Generic;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Localization;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;

namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{

    /// <summary>
    /// Range rule that checks the ranges of evaluated values.
    /// </summary>
    internal class ComplexRangeRule : RangeRule
    {
        /// <summary>
        ///  Informations about lower bound addendum leaf.
        /// </summary>
        private NodesIdentifier _lowerBoudLeafAddendum;
        /// <summary>
        /// Informations about upper bound addendum leaf.
        /// </summary>
        protected NodesIdentifier _upperBoudLeafAddendum;
        /// <summary>
        /// Lower bound addendums.
        /// </summary>
        private List<DynamicValidationInfos> _lowerBoundAdds;
        /// <summary>
        /// Upper bound addendums.
        /// </summary>
        private List<DynamicValidationInfos> _upperBoundAdds;

      
      
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="node">Node contaning rule definiition.</param>
        /// <param name="rtype">Complex range rule, ComplexInRangeRule and ComplexPutOfRangeRule..</param>
        internal ComplexRangeRule(XmlNode node, RuleType rtype)
            : base(node, rtype)
        {
            _lowerBoudLeafAddendum = RuleParser.ParseNodeIdentifier(node.SelectSingleNode("masterLeafLowerBoundAddendum"));
            _upperBoudLeafAddendum = RuleParser.ParseNodeIdentifier(node.SelectSingleNode("masterLeafUpperBoundAddendum"));
        }

        #region private protected methods

        /// <summary>
        /// Creates a Rang for reference and value in info.
        /// </summary>
        /// <param name="info">Validation info taken form documment on which check value range.</param>
        /// <returns>Range.</returns>
        protected override Range CreateRange(DynamicValidationInfos info)
        {
            ulong lbFound = GetBound(info.Id, _lowerBounds);
            ulong ubFound = GetBound(info.Id, _upperBounds);
            ulong lbaFound = GetBound(info.Id, _lowerBoundAdds);
            ulong ubaFound = GetBound(info.Id, _upperBoundAdds);


            return new Range(_rangeRuleType, lbFound, ubFound, lbaFound, ubaFound);
        }

        /// <summary>
        /// Reads bounds values from document.
        /// </summary>
        /// <param name="doc">Dovument from which read values.</param>
        protected override void ReadBoundValues(XmlDocument doc)
        {
            base.ReadBoundValues(doc);
            _lowerBoundAdds = SVMUtility.RetrieveValues(doc,_lowerBoudLeafAddendum);
            _upperBoundAdds = SVMUtility.RetrieveValues(doc,_upperBoudLeafAddendum);
        }
        #endregion
    }
}
