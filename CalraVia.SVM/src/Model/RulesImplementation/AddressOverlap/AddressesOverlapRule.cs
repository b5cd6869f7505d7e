/*
 * Reports items whose addresses collide. Validate reads every address that the rule's node
 * identifiers select in the document, lets SVMUtility.FindOverlaps pick out the values met more
 * than once, groups all addresses that carry such a value by entity id and node identifier, and
 * adds one validity item per group with the rule's severity and localized message.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Utility;
using calravia.common.SVM.src.utility;

namespace CalraVia.SVM.Model.RulesImplementation.AddressOverlap
{
    /// <summary>
    /// Rule that checks that the addresses of a project's items do not overlap:
    /// one item for each entity that shares addresses with another.
    /// </summary>
    internal class AddressesOverlapRule : AddressOverlapRuleBase
    {
        internal AddressesOverlapRule(XmlNode node)
            : base(node, RuleType.AddressesOverlap, string.Empty)
        {
        }

        internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity projectValidity = new ProjectValidity();

            List<AddressOverlapInfo> addresses = new List<AddressOverlapInfo>();
            foreach (NodesIdentifierForAddressOverlap nodeIdentifier in _nodeIdentifierList)
            {
                addresses.AddRange(nodeIdentifier.GetValues(doc));
            }

            // FindOverlaps yields one entry per value that occurs at least twice, so this list
            // holds each colliding address once; for example values 10,10,11,11,12 give 10 and 11.
            List<string> overlappedValues = SVMUtility.FindOverlaps(addresses).Select(info => info.Value).ToList();

            List<EntityOverlap> entities = new List<EntityOverlap>();
            // Every address with a colliding value is kept, including the first occurrence that
            // FindOverlaps passed over, so both sides of a collision are reported. Example: A:10,
            // B:10, B:11, C:11 give A→[10], B→[10,11], C→[11], three items.
            foreach (AddressOverlapInfo info in addresses.Where(a => overlappedValues.Contains(a.Value)))
            {
                int index = entities.FindIndex(e => e.EntityId == info.Id && e.NodeIdentifier == info.NodeIdentifier);
                if (index < 0)
                {
                    entities.Add(new EntityOverlap { EntityId = info.Id, NodeIdentifier = info.NodeIdentifier, OverlappedAddresses = new List<int>() });
                    index = entities.Count - 1;
                }
                // int.Parse throws a FormatException if an overlapping value is not a decimal
                // integer.
                entities[index].OverlappedAddresses.Add(int.Parse(info.Value));
            }

            foreach (EntityOverlap entity in entities)
            {
                ValidityItem validityItem = new ValidityItem();
                validityItem.Severity = GetSeverity();
                // Message arguments: {0} the entity's addresses joined with ';' (Distinct, since
                // one entity can hold the same address twice), {1} the leaf's label from
                // htLeafDescription or the leaf itself, {2} the entity id.
                validityItem.ItemValidityDescription = GetErrorMessage(new string[] {
                    SVMUtility.GetListDescription(entity.OverlappedAddresses.Distinct().Select(a => a.ToString()).ToList()),
                    GetLeafDescription(htLeafDescription, GetWrongLeaf(entity.NodeIdentifier)),
                    entity.EntityId
                });
                validityItem.DataSource = GetWrongLeafDataSource(entity.NodeIdentifier);
                validityItem.RelativeLeaf = GetWrongLeafLeaf(entity.NodeIdentifier);
                validityItem.ItemId = entity.EntityId;
                validityItem.Leaf = GetWrongLeaf(entity.NodeIdentifier);
                projectValidity.Add(validityItem);
            }

            return projectValidity;
        }
    }
}
