/*
 * Checks that each value under a leaf parses as an unsigned integer and falls inside, or outside,
 * a range that a subclass builds for each value. The constructor maps the rule type to InRange or
 * OutOfRange in _rangeRuleType. Validate calls ReadBoundValues to fill _leafValuesList, then for
 * each entry calls CreateRange, parses the value and evaluates it, recording one ValidityItem per
 * failure. Subclasses can override ReadBoundValues and GetErrorMessageArgs.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using CalraVia.SVM.Model;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Utility;
using CalraVia.SVM.Parser;
using System.Collections;

namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    internal abstract class RangeRuleBase : Rule
    {
        protected RangeRuleType _rangeRuleType;

        protected List<DynamicValidationInfos> _leafValuesList;
        protected NodesIdentifier _leafValues;

        internal RangeRuleBase(XmlNode n, RuleType rtype)
            : base(n, rtype)
        {
            // AddressesOverlapMultiProject and any unlisted type leave _rangeRuleType at its
            // default value.
            switch (rtype)
            {
                case RuleType.Exclusion:
                case RuleType.OutOfRange:
                case RuleType.ComplexOutOfRange:
                    _rangeRuleType = RangeRuleType.OutOfRange;
                    break;
                case RuleType.Inclusion:
                case RuleType.InRange:
                case RuleType.ComplexInRange:
                    _rangeRuleType = RangeRuleType.InRange;
                    break;
                case RuleType.AddressesOverlapMultiProject:
                    break;
                default:
                    break;
            }
        }

        internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity validityItemList = new ProjectValidity();

	        // This call must run before the loop because it fills _leafValuesList, which the loop
	        // reads.
	        ReadBoundValues(doc);

	        foreach(DynamicValidationInfos info in _leafValuesList)
	        {
                Range r = CreateRange(info);

                ulong d;

                // A value that does not parse as a ulong, such as "-1", "0x10" or "abc", fails the
                // rule without reaching Evaluate.
                bool eval = ulong.TryParse(info.Value, out d);

                if (eval)
                {
                    eval = r.Evaluate(d);
                }

                if (!eval)
		        {
			        ValidityItem validityItem = new ValidityItem();
					        validityItem.Severity = GetSeverity();

			        // The bounds in the message come from RealLBound and RealUBound of the range
			        // built for this value.
			        string[] args = GetErrorMessageArgs(info.Value, htLeafDescription, r.RealLBound.ToString(), r.RealUBound.ToString());

			        validityItem.ItemValidityDescription = GetErrorMessage(args);

					        validityItem.DataSource = GetWrongLeafDataSource(_leafValues);
			        validityItem.RelativeLeaf = GetWrongLeafLeaf(_leafValues);
			        validityItem.ItemId = info.Id;	
					        validityItem.Leaf = GetWrongLeaf(_leafValues);
			        validityItemList.Add(validityItem);
		        }

	        }

	        return validityItemList;
        }

        /// <summary>
        /// Method to create a range
        /// </summary>
        protected abstract Range CreateRange(DynamicValidationInfos info);

        protected virtual void ReadBoundValues(XmlDocument doc)
        {
            // The default reads every value of _leafValues from the document; an override must
            // still set _leafValuesList, because Validate iterates it.
            _leafValuesList = SVMUtility.RetrieveValues(doc, _leafValues);
        }

        protected virtual string[] GetErrorMessageArgs(String actualValue, Hashtable htLeafDescriptions, String lb, String ub)
        {
            return new string[] { 
                actualValue,
                GetLeafDescription(htLeafDescriptions, _leafValues.GetWrongLeaf()),
				lb,
				ub,
            };
        }
    }
}
