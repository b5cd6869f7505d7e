/*
 * Compares every value found under the slaveLeaf identifier against a fixed string read from the
 * rule's value child, with the comparison supplied by the subclass Compare. Validate reads all
 * values through SVMUtility.RetrieveValues and stores them in _leafValuesList. It then adds one
 * ValidityItem for each value that fails, carrying that value's Id so the offending element can be
 * located.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using CalraVia.SVM.Utility;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Model;
using System.Collections;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.SVM.Model.RulesImplementation.EqualityRules
{
    internal abstract class CompareRuleBase : Rule
    {
        private const string _valueNode = "value";

        private string _value;
        private NodesIdentifier _leafValues;
        private List<DynamicValidationInfos> _leafValuesList;

        internal CompareRuleBase(XmlNode node, RuleType rtype)
            : base(node, rtype)
        {
            _leafValues = RuleParser.ParseNodeIdentifier(node.SelectSingleNode("slaveLeaf"));
            // The InnerText of the value child is kept as a raw string, and Compare receives it
            // unchanged for every value.
            _value = node.SelectSingleNode(_valueNode).InnerText;                        
        }

        internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity validityItemList = new ProjectValidity();

            // The list is overwritten on each Validate call, so it reflects only the last document
            // validated.
            _leafValuesList =
                SVMUtility.RetrieveValues(doc, _leafValues);
            
            foreach (DynamicValidationInfos info in _leafValuesList)
            {
                if (!Compare(info, _value))
                {
                    ValidityItem vi = new ValidityItem();                    
                    vi.Severity = GetSeverity();
                    
                    // The message arguments are the leaf description, the expected value, and then
                    // the value actually found.
                    string[] args = new String[] {
                        GetLeafDescription(htLeafDescription, _leafValues.GetWrongLeaf()),
                        _value, 
                        info.Value
                    };

                    vi.ItemValidityDescription = GetErrorMessage(args);

                    vi.DataSource = GetWrongLeafDataSource(_leafValues);
                    vi.RelativeLeaf = GetWrongLeafLeaf(_leafValues);
                    vi.ItemId = info.Id;
                    vi.Leaf = GetWrongLeaf(_leafValues);
                    validityItemList.Add(vi);
                }
            }

            return validityItemList;
        }

        /// <summary>
        /// Compare method
        /// </summary>
        /// <param name="info">value</param>
        /// <param name="compareValue">value to compare</param>
        protected abstract bool Compare(DynamicValidationInfos info, string compareValue);
    }
}
