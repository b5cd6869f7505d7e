/*
 * Checks one relation between a slave leaf and a master leaf of an XML document, with the test
 * supplied by a subclass through Check. The constructor parses both NodesIdentifier values from
 * the rule node's masterLeaf and slaveLeaf children. Validate turns them into path strings, calls
 * Check once, and returns either an empty ProjectValidity or one holding a single ValidityItem.
 */
using System.Xml;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;
using CalraVia.Core.Validation.ProjectsValidity;
using System.Collections;

namespace CalraVia.SVM.Model.RulesImplementation.DependencyRules
{
    internal abstract class DependencyBaseRule:Rule
    {
        protected NodesIdentifier _master;
        protected NodesIdentifier _slave;

        internal DependencyBaseRule(XmlNode node, RuleType ruleType):base(node, ruleType)
        {
            _master = RuleParser.ParseNodeIdentifier(node.SelectSingleNode("masterLeaf"));
            _slave = RuleParser.ParseNodeIdentifier(node.SelectSingleNode("slaveLeaf"));
        }

        internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity validityItemList = new ProjectValidity();

	        // GetWrongLeaf yields Leaf alone when DataSource is empty, else DataSource + "/" +
	        // Leaf, so DataSource "ds" with Leaf "a/b" gives "ds/a/b".
	        string slaveLeaf = _slave.GetWrongLeaf();
	        string masterLeaf = _master.GetWrongLeaf();

		        if(!Check(doc, slaveLeaf, masterLeaf))
		        {
			        ValidityItem vi = new ValidityItem();
					        vi.Severity = GetSeverity();
			        // The message arguments are the slave path and then the master path, the same
			        // strings Check received.
			        string[] args = new string[] { slaveLeaf, masterLeaf };

			        vi.ItemValidityDescription = GetErrorMessage(args);
					        vi.Leaf = GetWrongLeaf(_slave);
			        vi.DataSource = _slave.DataSource;
			        vi.RelativeLeaf  = _slave.Leaf;
			        validityItemList.Add(vi);
		        }

		        return validityItemList;
        }

        /// <summary>
        /// Check rule
        /// </summary>
        /// <param name="doc">Xml to validate</param>
        /// <param name="slaveLeaf">Slave leaf xpath</param>
        /// <param name="masterLeaf">Master leaf xpath</param>
        protected abstract bool Check(XmlDocument doc, string slaveLeaf, string masterLeaf);

        
    }
}
