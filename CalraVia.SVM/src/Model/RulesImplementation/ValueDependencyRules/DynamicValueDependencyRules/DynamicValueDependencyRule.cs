/*
 * Plain dependency rule on the default masterLeaf and slaveLeaf children. A second constructor
 * lets subclasses supply their own leaf names and RuleType.
 */
using System.Xml;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;
using CalraVia.Core.Validation.ProjectsValidity;


namespace CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.DynamicValueDependencyRules
{
    class DynamicValueDependencyRule : DynamicValueRule
    {
        internal DynamicValueDependencyRule(XmlNode n)
            : base(n, RuleType.DynamicValueDependency, DynamicValueRuleType.DynamicValueDependency)
        {

        }

        /// <summary>
        /// Used by subclasses such as the address rule; the comparison mode stays dependency.
        /// </summary>
        internal DynamicValueDependencyRule(XmlNode n, string masterLeaf, string slaveLeaf, RuleType rType)
            : base(n, rType, DynamicValueRuleType.DynamicValueDependency, masterLeaf, slaveLeaf)
        {
        }
    }

}
