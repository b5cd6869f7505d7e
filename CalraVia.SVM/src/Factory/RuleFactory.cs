/*
 * Maps a rule's type name to a new rule object built from the rule's XML node. The name is parsed
 * into RuleType, with a failed parse treated as Unknown. Each handled member then constructs its
 * own rule class, passing the node unchanged to that constructor, while every other value throws a
 * localized error that quotes the node. The factory keeps no state, so calls are independent and
 * each returns a fresh rule.
 */
using System;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.SVM.Localization;
using CalraVia.SVM.Model.RulesImplementation;
using CalraVia.SVM.Model.RulesImplementation.AddressOverlap;
using CalraVia.SVM.Model.RulesImplementation.DependencyRules;
using CalraVia.SVM.Model.RulesImplementation.EqualityRules;
using CalraVia.SVM.Model.RulesImplementation.ExistOnValueRules;
using CalraVia.SVM.Model.RulesImplementation.NumerosityRules;
using CalraVia.SVM.Model.RulesImplementation.PlantRules;
using CalraVia.SVM.Model.RulesImplementation.RangeRules;
using CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules;
using CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.ConditionedDynamicValueDependencyRules;
using CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.DynamicValueDependencyRules;

namespace CalraVia.SVM.Factory
{
    /// <summary>
    /// Creates the rule that the rule node's name (a RuleType name) asks for.
    /// </summary>
    internal class RuleFactory
    {
        /// <summary>
        /// Each call builds a new rule, and reading the node is left entirely to the chosen rule's
        /// constructor.
        /// </summary>
        internal Rule GetRule(string name, XmlNode node)
        {
            RuleType ruleType;
            // Enum.TryParse is case-sensitive here, so equality does not match Equality. A numeric
            // string parses to the member with that underlying value, or to an undefined value
            // that then reaches the default case. Null or any other unmatched text falls back to
            // Unknown.
            if (!Enum.TryParse(name, out ruleType))
                ruleType = RuleType.Unknown;

            // Each listed rule type maps to its own class. Any RuleType member without a case
            // here, Unknown included, reaches the default and throws.
            switch (ruleType)
            {
                case RuleType.Equality:
                    return new EqualityRule(node);
                case RuleType.Inequality:
                    return new InequalityRule(node);
                case RuleType.Inclusion:
                    return new InclusionRule(node);
                case RuleType.AddressesOverlapMultiProject:
                    return new AddressOverlapMultiProject(node);
                case RuleType.Exclusion:
                    return new ExclusionRule(node);
                case RuleType.Minimum:
                    return new MinimumRule(node);
                case RuleType.Maximum:
                    return new MaximumRule(node);
                case RuleType.MinimumWithValue:
                    return new MinimumWithValueRule(node);
                case RuleType.MaximumWithValue:
                    return new MaximumWithValueRule(node);
                case RuleType.Dependency:
                    return new DependencyRule(node);
                case RuleType.Conflict:
                    return new ConflictRule(node);
                case RuleType.InverseDependency:
                    return new InverseDependencyRule(node);
                case RuleType.InverseConflict:
                    return new InverseConflictRule(node);
                case RuleType.ValueDependency:
                    return new ValueDependecyRule(node);
                case RuleType.ValueConflict:
                    return new ValueConflictRule(node);
                case RuleType.ExistOnValue:
                    return new ExistOnValueRule(node);
                case RuleType.NotExistOnValue:
                    return new NotExistOnValueRule(node);
                case RuleType.InRange:
                    return new InRangeRule(node);
                case RuleType.OutOfRange:
                    return new OutOfRangeRule(node);
                case RuleType.ComplexInRange:
                    return new ComplexInRangeRule(node);
                case RuleType.ComplexOutOfRange:
                    return new ComplexOutOfRangeRule(node);
                case RuleType.NetMask:
                    return new NetmaskRule(node);
                case RuleType.DynamicValueConflict:
                    return new DynamicValueConflictRule(node);
                case RuleType.DynamicValueDependency:
                    return new DynamicValueDependencyRule(node);
                case RuleType.DynamicMinimumWithValue:
                    return new DynamicMinimumWithValueRule(node);
                case RuleType.DynamicMaximumWithValue:
                    return new DynamicMaximumWithValueRule(node);
                case RuleType.DynamicValueDependencyForAddresses:
                    return new DynamicValueDependencyForAddressesRule(node);
                case RuleType.AddressesOverlap:
                    return new AddressesOverlapRule(node);
                case RuleType.PasswordOpen:
                    return new PasswordOpenRule(node);
                case RuleType.MacAddress:
                    return new MacAddressRule(node);
                case RuleType.ConditionedDynamicValueConflict:
                    return new ConditionedDynamicValueConflictRule(node);
                case RuleType.ConditionedDynamicValueDependency:
                    return new ConditionedDynamicValueDependencyRule(node);
                default:
                    // The error message embeds the node's full XML so it shows which rule node
                    // failed; the name passed in is not part of the message.
                    throw new BTException(string.Format(Localize.GetString("err.RuleNodeNotValid"), node.OuterXml));
            }
        }
    }
}
