using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Localization;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;

namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    /// <summary>
    /// Inclusion rule.
    /// </summary>
    internal class InclusionRule : ExclusionInclusionRuleBase
    {
     
        
        /// <summary>
        /// Constructorr.
        /// </summary> 
        /// <param name="n">Node that defines the rule.</param>
        internal InclusionRule(XmlNode n)
            : base(n, RuleType.Inclusion)
        {
        }


      
      
    }
}
