/*
 * Count rules that select nodes directly by XPath and judge the resulting node list as a whole.
 * Validate calls the subclass Check with _count and the selected nodes. On failure it adds one
 * ValidityItem whose message parameters come from the overridable GetErrorMessageParams.
 */
using System.Xml;
using CalraVia.SVM.Model;
using System.Collections;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.SVM.Model.RulesImplementation.NumerosityRules
{
    internal abstract class StaticNumerousityRuleBase : NumerousityRuleBase
    {
        internal StaticNumerousityRuleBase(XmlNode node, RuleType rtype)
            : base(node, rtype)
        {
            ;
        }

        protected abstract bool Check(int count, XmlNodeList nl);

        internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {                        
            ProjectValidity validityItemList = new ProjectValidity();

            // GetLeafXPath builds the full path from DataSource, Item and Leaf; an XPath that
            // matches nothing gives an empty list, not null.
            XmlNodeList nl = doc.SelectNodes(_leaf.GetLeafXPath());

            if (!Check(_count, nl))
            {
                ValidityItem vi = new ValidityItem();
                vi.Severity = GetSeverity();
                
                string[] errParams = GetErrorMessageParams(htLeafDescription,nl);

                vi.ItemValidityDescription = GetErrorMessage(errParams);

                vi.Leaf = GetWrongLeaf(_leaf);
                validityItemList.Add(vi);

            }
            return validityItemList;
        }

        protected virtual string[] GetErrorMessageParams(Hashtable htLeafDescription, XmlNodeList nl)
        {
            // The parameters are the leaf description, the allowed count, and the actual node
            // count.
            return new string[] {
                GetLeafDescription(htLeafDescription, _leaf.GetWrongLeaf()),
                _count.ToString(), 
                nl.Count.ToString() 
            };
        }
    }
}
