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
    /// Base rule for exclusion/inclusion range rules.
    /// </summary>
    internal class ExclusionInclusionRuleBase : RangeRuleBase
    {
        /// <summary>
        /// Lower bound value.
        /// </summary>
        protected ulong _lowerBound;
        /// <summary>
        /// Upper bound value.
        /// </summary>
        protected ulong _upperBound;

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="n">Node that defines the rule.</param>
        /// <param name="rtype">Specific rule type.</param>
        internal ExclusionInclusionRuleBase(XmlNode n, RuleType rtype)
            : base(n, rtype)
        {
            if (!ulong.TryParse(n.SelectSingleNode("lower").InnerText, out _lowerBound) || !ulong.TryParse(n.SelectSingleNode("upper").InnerText, out _upperBound))
                throw new BTException(string.Format(Localize.GetString("err.IntegerValueRequired"), "lower"));
            if (_upperBound < _lowerBound)
                throw new BTException(string.Format(Localize.GetString("err.LowerBoundVsUpperBound"), _lowerBound.ToString(), _upperBound.ToString()));

            _leafValues = RuleParser.ParseNodeIdentifier(n.SelectSingleNode("leaf"));
        }

        /// <summary>
        /// Creates an instance of the Range class.
        /// </summary>
        /// <param name="info">Informations about evaluated value.</param>
        /// <returns>New Range instance.</returns>
        protected override Range CreateRange(DynamicValidationInfos info)
        {
            return new Range(_rangeRuleType,_lowerBound,_upperBound);
        }

        /// <summary>
        /// Reads boundaries values.
        /// </summary>
        /// <param name="doc">Document for read boundaries value.</param>
        protected override void ReadBoundValues(XmlDocument doc)
        {
            base.ReadBoundValues(doc);
        }
    }
}
