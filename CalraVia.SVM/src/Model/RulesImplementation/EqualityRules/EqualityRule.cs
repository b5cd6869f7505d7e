using System;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Localization;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;

namespace CalraVia.SVM.Model.RulesImplementation.EqualityRules
{
    /// <summary>
    /// Equality rule.
    /// </summary>
    internal class EqualityRule : CompareRuleBase
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="node">Node contaning rule definiition.</param>
        internal EqualityRule(XmlNode node)
            : base(node, RuleType.Equality)
        {

        }

        /// <summary>
        /// Compares the validation info and the received string.
        /// </summary>
        /// <param name="info">Validation's info consisting of calculated value and identifier leaf.</param>
        /// <param name="compareValue">Value to compare.</param>
        /// <returns>Returns true if the values are equal.</returns>
        protected override bool Compare(DynamicValidationInfos info, string compareValue)
        {
            return info.Value.Equals(compareValue);
        }
    }
}
