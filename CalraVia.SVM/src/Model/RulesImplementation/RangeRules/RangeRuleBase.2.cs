using System;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Localization;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;

namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    /// <summary>
    /// Base class for the  rules that check the ranges of evaluated values.
    /// </summary>
    internal class RangeRuleBase : Rule
    {

        #region properties

        /// <summary>
        /// Represents special range  rule type.
        /// </summary>
        protected RangeRuleType _rangeRuleType;
        #endregion

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="node">Node contaning rule definiition.</param>
        /// <param name="rtype">Range rule type.</param>
        internal RangeRuleBase(XmlNode node, RuleType rtype)
            : base(node, rtype)
        {
            if (rtype == RuleType.InRange)
                _rangeRuleType = RangeRuleType.InRange;
            else
                _rangeRuleType = RangeRuleType.OutOfRange;
        }
    }
}
