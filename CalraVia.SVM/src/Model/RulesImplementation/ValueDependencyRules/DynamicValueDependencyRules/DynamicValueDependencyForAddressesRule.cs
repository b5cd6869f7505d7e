/*
 * Checks that each target value read from the address leaf depends correctly on the values read
 * from the interface leaf. The target values are filtered through the CheckStringPresence filter
 * before they are compared. This class sets no type of its own, so the base constructor fixes the
 * mode as dependency. Each mismatch reported by DynamicValidationInfos.CompareList becomes one
 * ValidityItem, and every message repeats the description of all source values.
 */
using System.Collections;
using System.Collections.Generic;
using System.Xml;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;

namespace CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.DynamicValueDependencyRules
{
    class DynamicValueDependencyForAddressesRule: DynamicValueDependencyRule
    {
        /// <summary>
        /// Rule node child names used as the slave and master paths instead of the defaults.
        /// </summary>
        const string slaveLeaf = "addressesLeaf";
        const string masterLeaf = "interfacesLeaf";

        internal DynamicValueDependencyForAddressesRule(XmlNode n)
            : base(n, masterLeaf, slaveLeaf, RuleType.DynamicValueDependencyForAddresses)
        {

        }

        internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity rValue = new ProjectValidity();

            List<DynamicValidationInfos> sourceValues = SVMUtility.RetrieveValues(doc, _source);
            // Only target values are filtered, with the arguments shown. The source list is used
            // as read.
            List<DynamicValidationInfos> targetValues = SVMUtility.RetrieveValues(doc, _target, SVMUtility.DynamicValidationInfosFilterType.CheckStringPresence, new object[] {"#", true, false });
            List<DynamicValidationInfos> invalidMatch = null;

            switch (dynamicValueRuleType)
            {
                case DynamicValueRuleType.DynamicValueConflict:
                    // The last argument to CompareList selects the mode: false for conflict and
                    // true for dependency.
                    invalidMatch = DynamicValidationInfos.CompareList(sourceValues, targetValues, false);
                    break;
                case DynamicValueRuleType.DynamicValueDependency:
                    invalidMatch = DynamicValidationInfos.CompareList(sourceValues, targetValues, true);
                    break;
            }
            // Built once, so every reported item carries the same full list of source values as
            // its third placeholder.
            string sourceDescription = SVMUtility.GetListDescription(sourceValues);

            foreach (DynamicValidationInfos dvi in invalidMatch)
            {
                string wrongLeaf = GetWrongLeaf(_target);
                ValidityItem validityItem = new ValidityItem()
                {
                    Severity = GetSeverity(),
                    ItemValidityDescription = GetErrorMessage(new string[] { dvi.Value, GetLeafDescription(htLeafDescription, wrongLeaf), sourceDescription }),
                    DataSource = GetWrongLeafDataSource(_target),
                    RelativeLeaf = GetWrongLeafLeaf(_target),
                    ItemId = dvi.Id,
                    Leaf = GetWrongLeaf(_target)
                };
                rValue.Add(validityItem);
            }

            return rValue;
        }
    }

}
