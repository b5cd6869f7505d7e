using System.Collections.Generic;
using System.Xml;
using CalraVia.SVM.Parser;
using calravia.common.SVM.src.utility;

namespace CalraVia.SVM.Model.RulesImplementation.AddressOverlap
{
    /// <summary>
    /// Base of the address overlap rules: each element child of the rule node describes where addresses are read
    /// (attribute "leaf" for single addresses, or "lowerBound"/"upperBound"/"isSingle" for ranges, optional "baseAddress").
    /// </summary>
    internal abstract class AddressOverlapRuleBase : Rule
    {
        protected readonly List<NodesIdentifierForAddressOverlap> _nodeIdentifierList;

        internal AddressOverlapRuleBase(XmlNode node, RuleType ruleType, string codeBaseXPath)
            : base(node, ruleType)
        {
            _nodeIdentifierList = new List<NodesIdentifierForAddressOverlap>();
            foreach (XmlNode child in node.ChildNodes)
            {
                NodesIdentifierForAddressOverlap nid = RuleParser.ParseNodesIdentifierForAddressOverlap(child, codeBaseXPath);
                if (nid != null)
                    _nodeIdentifierList.Add(nid);
            }
        }
    }
}
