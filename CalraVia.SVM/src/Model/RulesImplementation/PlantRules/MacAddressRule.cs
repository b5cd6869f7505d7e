/*
 * Checks the MAC address leaf of each device in a plant document. Each selected node is read
 * together with its sub-node values, and its guid is parsed from the guid sub-node. A value that
 * fails Validator.CheckMacAddress produces one item for that device. Values that pass are grouped
 * by their exact text, and every device in a group of two or more gets its own duplicate item.
 */
using CalraVia.Core.Validation;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Localization;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;
using System.Collections;
using System.Collections.Generic;
using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.PlantRules
{
    /// <summary>
    /// Plant rule whose leaf path comes from the rule definition's "leaf" child and whose extra
    /// values come from fixed sub-node names.
    /// </summary>
    class MacAddressRule: PlantRule
    {
        private readonly NodesIdentifier _xPath;

        internal MacAddressRule(XmlNode n) : base(n, RuleType.MacAddress)
        {
            // Assigning a new list replaces any AdditionalInfos the parser may have set, so only
            // the six sub-nodes below are read. Both the guid used in Validate and the
            // placeholders built by PlantRule.GetMessagePlaceHolders depend on them.
            _xPath = RuleParser.ParseNodeIdentifier(n.SelectSingleNode("leaf"));
            _xPath.AdditionalInfos = new List<AdditionalInfo>();
            _xPath.AdditionalInfos.Add(new AdditionalInfo(AdditionalInfoType.SubNode,"macAddress"));
            _xPath.AdditionalInfos.Add(new AdditionalInfo(AdditionalInfoType.SubNode, "projectName"));
            _xPath.AdditionalInfos.Add(new AdditionalInfo(AdditionalInfoType.SubNode, "passwordOpen"));
            _xPath.AdditionalInfos.Add(new AdditionalInfo(AdditionalInfoType.SubNode, "deviceType"));
            _xPath.AdditionalInfos.Add(new AdditionalInfo(AdditionalInfoType.SubNode, "guid"));
            _xPath.AdditionalInfos.Add(new AdditionalInfo(AdditionalInfoType.SubNode, "id"));
        }

        internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity projectValidity = new ProjectValidity();
            string expr = _xPath.GetLeafXPath();

            // The node list is used only to stop early when the selection yields null. The values
            // themselves are read again through RetrieveValuesWithAdditionalInfos.
            XmlNodeList nodeList = doc.SelectNodes(expr);
            if (nodeList == null)
            {
                return projectValidity;
            }

            // Maps each well-formed MAC text to the guids of the devices that carry it; only
            // addresses that passed the format check are added.
            Dictionary<string,List<System.Guid>> macAddressesAccepted= new Dictionary<string,List<System.Guid>>();

            List<XmlValueWithAdditionalInfos> xmlValueWithAdditionalInfos = SVMUtility.RetrieveValuesWithAdditionalInfos(doc, _xPath);

            

            foreach (XmlValueWithAdditionalInfos xmlValue in xmlValueWithAdditionalInfos)
            {
                // new Guid throws if the guid sub-node text is not a valid GUID, which stops the
                // whole validation.
                System.Guid guidFromXMLValue = new System.Guid(xmlValue.GetAdditionalValue("guid"));
                string macAddress = xmlValue.GetValue();

                ValidityItem validityItem; 
                // A malformed address is reported on its own and is left out of the duplicate
                // check, so it can never also be reported as duplicated.
                if (!CheckMacAddress(macAddress, out validityItem, GetMessagePlaceHolders(xmlValue)))
                {
                    validityItem.SetSingleGuid(guidFromXMLValue);
                    projectValidity.Add(validityItem);
                }
                else
                {
                    // Grouping uses the default string comparer, so it is case-sensitive and
                    // exact. Addresses that differ only in letter case or separators are not
                    // treated as the same.
                    if (macAddressesAccepted.ContainsKey(macAddress))
                    {
                        macAddressesAccepted[macAddress].Add(guidFromXMLValue);
                    }
                    else
                    {
                        macAddressesAccepted.Add(macAddress, new List<System.Guid>() { guidFromXMLValue});
                    }
                }
            }

            foreach (KeyValuePair<string, List<System.Guid>> pair in macAddressesAccepted)
            {
                // Example: devices g1, g2 and g3 all carry the same address, so Count is 3 and
                // three items are added, one per guid. An address seen once gives no item.
                if (pair.Value.Count >= 2)
                {
                    foreach (System.Guid g in pair.Value)
                    {
                        // The message is built for each device, but it is the same text for every
                        // device in the group, filled only with the duplicated address.
                        string errorDescription =  string.Format(Localize.GetString("SVM.Messages.DuplicatedMacAddress"), pair.Key);
                       
                        ValidityItem validityItem = new ValidityItem()
                        {
                            Severity = GetSeverity(),
                            ItemValidityDescription = errorDescription,
                            DataSource = GetWrongLeafDataSource(_xPath),
                            RelativeLeaf = GetWrongLeafLeaf(_xPath),
                            Leaf = GetWrongLeaf(_xPath)
                        };

                        validityItem.SetSingleGuid(g);

                        projectValidity.Add(validityItem);
                    }
                }
            }

            return projectValidity;
        }

        /// <summary>
        /// Returns false and a filled item when the format check fails. On success it returns true
        /// and sets validityItem to null, so callers may use the item only on the false branch.
        /// </summary>
        private bool CheckMacAddress(string macAddress, out ValidityItem validityItem, string[] args)
        {
            if (!Validator.CheckMacAddress(macAddress))
            {
                validityItem = new ValidityItem()
                {
                    Severity = GetSeverity(),
                    ItemValidityDescription = GetErrorMessage(args),
                    DataSource = GetWrongLeafDataSource(_xPath),
                    RelativeLeaf = GetWrongLeafLeaf(_xPath),
                    Leaf = GetWrongLeaf(_xPath)
                };
                return false;
            }

            validityItem = null;
            return true;
        }

        /// <summary>
        /// Joins the addresses with commas and no spaces. For example, ["a","b","c"] goes "a", then
        /// "a,b", then "a,b,c". An empty list yields string.Empty.
        /// </summary>
        private static string GetMacAddressesDescription(List<string> duplicatedMacAddresses)
        {
            string rValue = string.Empty;
            duplicatedMacAddresses.ForEach(delegate (string address)
                 {
                     rValue = string.IsNullOrEmpty(rValue) ? address : string.Format("{0},{1}", rValue, address);
                 }
            );
            return rValue;
        }
            
    }
}
