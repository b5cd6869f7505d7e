/*
 * Numeric codes naming each kind of validation rule, from simple comparisons to address, mask,
 * password and multi-project checks. Every value is set explicitly, so reordering members never
 * changes a code.
 */
using CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules;
using CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.DynamicValueDependencyRules;
using CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.ConditionedDynamicValueDependencyRules;
using Debug = System.Diagnostics.Debug;
using CalraVia.SVM.Localization;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Model.RulesImplementation.RangeRules;

namespace CalraVia.SVM.Model.RulesImplementation
{
    enum RuleType
    {
        /// <summary>
        /// The only negative code. No member is 0, so an unset RuleType (default 0) names no rule.
        /// </summary>
        Unknown = -1,
        Equality = 1,
        Inequality = 2,
        Inclusion = 3,
        AddressesOverlapMultiProject = 4, /*TAG MULTI_PROJECT_RULE */
        Exclusion = 5,
        Minimum = 6,
        Maximum = 7,
        MinimumWithValue = 8,
        MaximumWithValue = 9,
        Dependency = 10,
        Conflict = 11,
        InverseDependency = 12,
        InverseConflict = 13,
        ValueDependency = 14,
        ValueConflict = 15,
        ExistOnValue = 16,
        NotExistOnValue = 17,
        /// <summary>
        /// InRange and OutOfRange are 18 and 19 here but 0 and 1 in RangeRuleType, so casting
        /// between the two enums does not map them.
        /// </summary>
        InRange = 18,
        OutOfRange = 19,
        ComplexInRange = 20,
        ComplexOutOfRange = 21,
        NetMask = 22,
        DynamicValueConflict = 23,
        DynamicValueDependency = 24,
        DynamicMinimumWithValue = 25,
        DynamicMaximumWithValue = 26,
        SubnetMaskCheck = 27,
        DynamicValueDependencyForAddresses = 28,
        AddressesOverlap = 29,
        PasswordOpen = 30,
        MacAddress = 31,
        ConditionedDynamicValueConflict = 32,
        ConditionedDynamicValueDependency = 33
    }
}
