using System;
using System.Collections;
using System.Collections.Generic;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Localization;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;

namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    /// <summary>
    /// Rule that checks the ranges of evaluated values.
    /// </summary>
    internal class RangeRule : RangeRuleBase
    {
        /// <summary>
        ///  Informations about lower bound leaf.
        /// </summary>
        protected NodesIdentifier _lowerBoudLeaf;
        /// <summary>
        /// Informations about upper bound leaf.
        /// </summary>
        protected NodesIdentifier _upperBoudLeaf;
        /// <summary>
        /// Lower bound numbers.
        /// </summary>
        protected List<DynamicValidationInfos> _lowerBounds;
        /// <summary>
        /// Upper bound numbers.
        /// </summary>
        protected List<DynamicValidationInfos> _upperBounds;
     
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="node">Node contaning rule definiition.</param>
        /// <param name="rtype">Range rule type.</param>
        internal RangeRule(XmlNode node, RuleType rtype)
            : base(node, rtype)
        {
            _lowerBoudLeaf = RuleParser.ParseNodeIdentifier(node.SelectSingleNode("masterLeafLowerBound"));
            _upperBoudLeaf = RuleParser.ParseNodeIdentifier(node.SelectSingleNode("masterLeafUpperBound"));
            _leafValues = RuleParser.ParseNodeIdentifier(node.SelectSingleNode("slaveLeaf"));
        }

        /// <summary>
        /// Checks the validity of the value calculated by the rule on the receieved document.
        /// </summary>
        /// <param name="doc">Document to check.</param>
        /// <param name="htLeafDescription">Description of wrong xPath.</param>
        /// <returns>ProjectValidity.</returns>
        internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            var result = new ProjectValidity();
            ReadBoundValues(doc);

            foreach (DynamicValidationInfos info in _leafValuesList)
            {
                var range = CreateRange(info);

                ulong val;
                if (!ulong.TryParse(info.Value, out val))
                {
                    throw new BTException(string.Format(Localize.GetString("SVM.Messages.Numeric"), Rule.GetLeafDescription(htLeafDescription, _leafValues.GetWrongLeaf()), info.Value));
                }

                if (!range.Evaluate(val))
                {
                    var wrongItem = new ValidityItem { Severity = GetSeverity() };

                    string wrongLeaf = GetWrongLeaf(_leafValues);

                    var args = GetErrorMessageArgs(info.Value, htLeafDescription, range.RealLBound.ToString() , range.RealUBound.ToString());
                   
                    wrongItem.ItemValidityDescription = GetErrorMessage(args);
                    wrongItem.DataSource = GetWrongLeafDataSource(_leafValues);
                    wrongItem.RelativeLeaf = GetWrongLeafLeaf(_leafValues);
                    wrongItem.ItemId = info.Id;
                    wrongItem.Leaf = GetWrongLeaf(_leafValues);
                    result.Add(wrongItem);
                }
            }
            return result;
        }
        
        /// <summary>
        /// Creates range.
        /// </summary>
        /// <param name="info">Items that check</param>
        /// <returns>Range.</returns>
        protected override Range CreateRange(DynamicValidationInfos info)
        {
            ulong lbFound = GetBound(info.Id, _lowerBounds);
            ulong ubFound = GetBound(info.Id, _upperBounds);

            
            return new Range(_rangeRuleType, lbFound, ubFound);
        }
        #region private methods

        /// <summary>
        /// Reads bounds values.
        /// </summary>
        /// <param name="doc">Document from which read the values.</param>
        protected override void ReadBoundValues(XmlDocument doc)
        {
            _lowerBounds = SVMUtility.RetrieveValues(doc, _lowerBoudLeaf);
            _upperBounds = SVMUtility.RetrieveValues(doc, _upperBoudLeaf);
            base.ReadBoundValues(doc);
        }

        #endregion
    }

  
}
