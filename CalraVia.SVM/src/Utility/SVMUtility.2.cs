/*
 * Static helpers for the validation rules, with no state of their own. Most of them select item
 * nodes through the XPath that a NodesIdentifier or ControlNode gives, read a value from each
 * item's leaf or attribute, and return the values paired with item information. Others filter
 * those values by substring presence, join lists with ';', look up the rules of a device type,
 * merge project documents under one root, and find repeated, shared or contiguous addresses.
 * Filtering can happen during retrieval (ValueMustBeChecked) or afterwards
 * (FilterDynamicValidationInfos), with the same three parameters in the same order.
 */
using System;
using System.Xml;
using System.Collections.Generic;
using CalraVia.Core.Exceptions;
using CalraVia.SVM.Model.RulesImplementation;
using CalraVia.SVM.Model;
using System.Linq;

using System.Xml.XPath;
using System.Security.Permissions;
using calravia.common.SVM.src.utility;

namespace CalraVia.SVM.Utility
{
    internal class SVMUtility
    {

        // ------------- RETRIEVE VALUES FROM DOCUMENT ------------------


        /// <summary>
        /// This methods search in document "doc" the values identified by "nid"
        /// </summary>
        /// <param name="doc">The document must be scanned</param>
        /// <param name="nid">Nodes Identifier</param>
        /// <returns>It returns a list of DynamicValidationInfos that contains information about the searched items (for example: height), plus other additional run-time parameters for diagnostic purpuose (for example: the ObjectID and project name)</returns>
        internal static List<DynamicValidationInfos> RetrieveValues(XmlDocument doc, NodesIdentifier nid)
        {
            // None lets every value through, so the empty parameter array is never read.
            return RetrieveValues(doc, nid, DynamicValidationInfosFilterType.None, new object[] { });
        }

        /// <summary>
        /// Undefined has no case in either filter switch, so passing it ends in a BTException.
        /// </summary>
        internal enum DynamicValidationInfosFilterType
        {
            Undefined = -1
                , None = 0
                , CheckStringPresence = 1
        }

        /// <summary>
        /// This methods search in document "doc" the values identified by "nid"
        /// </summary>
        /// <param name="doc">The document must be scanned</param>
        /// <param name="nid">Nodes Identifier</param>
        /// <returns>It returns a list of DynamicValidationInfos that contains information about the searched items (for example: height), plus other additional run-time parameters for diagnostic purpuose (for example: the ObjectID and project name)</returns>
        internal static List<DynamicValidationInfos> RetrieveValues(XmlDocument doc, NodesIdentifier nid, DynamicValidationInfosFilterType filterType, params object[] parameters)
        {
            // A null document or identifier gives an empty list, as does an XPath that selects
            // nothing.
            if (nid == null || doc == null)
            {
                return new List<DynamicValidationInfos>();
            }

            XmlNodeList itemsList = doc.SelectNodes(nid.GetItemLeaf());
            if (itemsList == null || itemsList.Count == 0)
            {
                return new List<DynamicValidationInfos>();
            }

            List<DynamicValidationInfos> ret = new List<DynamicValidationInfos>();

            foreach (XmlNode item in itemsList)
            {
                // With a DataSource the value sits in the Leaf under each item; without one the
                // item node itself is read. Items lacking the leaf are skipped.
                XmlNode dataSourceNode = (nid.DataSource != null) ? item.SelectSingleNode(nid.Leaf) : item;
                if (dataSourceNode == null)
                {
                    continue;
                }

                // The named attribute wins when present; otherwise InnerXml is used, which
                // includes the markup of child elements, not only their text.
                string toCheck = ((nid.Attribute != null) && (dataSourceNode.Attributes[nid.Attribute] != null)) ? dataSourceNode.Attributes[nid.Attribute].InnerText : dataSourceNode.InnerXml;

                string additionalInfo = nid.GetAdditionalInfo(item);

                string hValue;
                // The filter tests the raw text first; the item is added only if
                // PerformSubstringOperation also returns true, and the stored value is its out
                // result, not the raw text.
                if (ValueMustBeChecked(toCheck, filterType, parameters) && NodesIdentifier.PerformSubstringOperation(toCheck, out hValue, nid))
                {
                    ret.Add(new DynamicValidationInfos(additionalInfo, hValue));
                }
            }

            return ret;
        }

        /// <summary>
        /// Same item selection as RetrieveValues, but with no filter and no skip: every selected
        /// item must contain the leaf, since dataSourceNode is used without a null check.
        /// </summary>
        internal static List<XmlValueWithAdditionalInfos> RetrieveValuesWithAdditionalInfos(XmlDocument doc, NodesIdentifier nid)
        {
            if (nid == null || doc == null)
            {
                return new List<XmlValueWithAdditionalInfos>();
            }

            XmlNodeList itemsList = doc.SelectNodes(nid.GetItemLeaf());
            if (itemsList == null || itemsList.Count == 0)
            {
                return new List<XmlValueWithAdditionalInfos>();
            }

            List<XmlValueWithAdditionalInfos> ret = new List<XmlValueWithAdditionalInfos>();

            foreach (XmlNode item in itemsList)
            {
                XmlNode dataSourceNode = (nid.DataSource != null) ? item.SelectSingleNode(nid.Leaf) : item;

                string toCheck = dataSourceNode.InnerXml;
                XmlValueWithAdditionalInfos valueWithAdditionalInfos = new XmlValueWithAdditionalInfos(toCheck);

                // Each additional info is read from the item node, not from the data source node,
                // and stored under its element name.
                nid.AdditionalInfos.ForEach(delegate(AdditionalInfo addInfo)
                {
                    valueWithAdditionalInfos.AddAdditionalInfo(addInfo.ElementName, addInfo.GetValue(item));
                });

                ret.Add(valueWithAdditionalInfos);
            }

            return ret;
        }

        internal static string GetListDescription(List<DynamicValidationInfos> values)
        {
            List<string> strList = (from inf in values select inf.Value).ToList();

            return GetListDescription(strList);
        }

        /// <summary>
        /// Joins with ';' and no trailing separator: ["10","11","12"] gives "10;11;12", one element
        /// gives just that element, an empty list gives an empty string.
        /// </summary>
        internal static string GetListDescription(List<string> strList)
        {
            string heightsDescription = string.Empty;
            string separator = string.Empty;
            foreach (string str in strList)
            {
                heightsDescription += separator + str;
                separator = ";";
            }

            return heightsDescription;
        }

        /// <summary>
        /// Filters an already retrieved list. parameters must be a string, then keepIfPresent, then
        /// keepIfNotPresent; other types make the casts throw. None is not accepted here and throws
        /// a BTException.
        /// </summary>
        internal static List<DynamicValidationInfos> FilterDynamicValidationInfos(List<DynamicValidationInfos> inList, DynamicValidationInfosFilterType filterType, params object[] parameters)
        {
            switch (filterType)
            {
                case DynamicValidationInfosFilterType.CheckStringPresence:
                    {
                        string toCheck = (string)parameters[0];
                        bool keepIfPresent = (bool)parameters[1];
                        bool keepIfNotPresent = (bool)parameters[2];

                        return FilterDynamicValidationInfos_CheckStringPresence(inList, toCheck, keepIfPresent, keepIfNotPresent);
                    }
                default:
                    throw new BTException("Filter Type not Valid");
            }
        }

        private static List<DynamicValidationInfos> FilterDynamicValidationInfos_CheckStringPresence(List<DynamicValidationInfos> inList, string toCheck, bool keepIfPresent, bool keepIfNotPresent)
        {
            List<DynamicValidationInfos> retList = new List<DynamicValidationInfos>();

            inList.ForEach(delegate(DynamicValidationInfos dynamicValidationInfo)
            {
                // string.Contains is an ordinal, case-sensitive substring test.
                bool isPresent = dynamicValidationInfo.Value.Contains(toCheck);

                // Both flags true keeps every entry, both false keeps none, and one true keeps
                // just the present or just the absent ones.
                if ((isPresent && keepIfPresent) || (!isPresent && keepIfNotPresent))
                {
                    retList.Add(dynamicValidationInfo);
                }
            });

            return retList;
        }

        /// <summary>
        /// Decides per raw value during retrieval, before any substring operation, with the same
        /// parameter layout as FilterDynamicValidationInfos.
        /// </summary>
        private static bool ValueMustBeChecked(string value, DynamicValidationInfosFilterType filterType, params object[] parameters)
        {
            switch (filterType)
            {
                case DynamicValidationInfosFilterType.None:
                    return true;
                case DynamicValidationInfosFilterType.CheckStringPresence:
                    {
                        string toCheck = (string)parameters[0];
                        bool keepIfPresent = (bool)parameters[1];
                        bool keepIfNotPresent = (bool)parameters[2];

                        return ValueMustBeChecked_StringPresence(value, toCheck, keepIfPresent, keepIfNotPresent);
                    }
                default:
                    throw new BTException("Tipo di filtro non valido");
            }
        }

        private static bool ValueMustBeChecked_StringPresence(string value, string toCheck, bool keepIfPresent, bool keepIfNotPresent)
        {
            bool isPresent = value.Contains(toCheck);
            if ((isPresent && keepIfPresent) || (!isPresent && keepIfNotPresent))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Lookup follows the dictionary's comparer: DeviceTypeIdentifier does not override Equals,
        /// so unless the dictionary was built with DeviceTypeIdentifier.EqualityComparer keys match
        /// only by reference. The stored list itself is returned.
        /// </summary>
        internal static List<Rule> GetRules(Dictionary<DeviceTypeIdentifier, List<Rule>> rulesDictionary, DeviceTypeIdentifier deviceType)
        {
            if (rulesDictionary == null || rulesDictionary.Count == 0)
            {
                return new List<Rule>();
            }

            if (!rulesDictionary.ContainsKey(deviceType))
            {
                return new List<Rule>();
            }

            return rulesDictionary[deviceType];
        }

        /// <summary>
        /// A null validation item has no device type and so gets no rules.
        /// </summary>
        internal static List<Rule> GetRules(Dictionary<DeviceTypeIdentifier, List<Rule>> rulesDictionary, ValidationItem validationItem)
        {
            if (validationItem != null)
            {
                return GetRules(rulesDictionary, validationItem.DeviceType);
            }
            return new List<Rule>();
        }

        /// <summary>
        /// Wraps the root elements of all projects in one element named SVMConstants.DummyRoot, so
        /// a single XPath can query across projects. Documents without a root are skipped; with
        /// none left the result is just the empty root element.
        /// </summary>
        internal static XmlDocument CreateMultiProjectXml(IEnumerable<XmlDocument> allXmlDocs)
        {
            string dummyStr = string.Empty;
            foreach (XmlDocument prjDoc in allXmlDocs)
            {
                XmlNode docElem = prjDoc.DocumentElement;
                if (docElem == null)
                {
                    continue;
                }

                dummyStr += docElem.OuterXml;
            }

            string xmlStr = string.Format("<{0}>{1}</{0}>", SVMConstants.DummyRoot, dummyStr);
            XmlDocument xmldoc = new XmlDocument();
            xmldoc.LoadXml(xmlStr);

            return xmldoc;
        }

        /// <summary>
        /// Returns, in order of discovery, the second occurrence of every value that appears at
        /// least twice; later repeats are ignored. Example: values 5,7,5,5,7 give the infos at the
        /// third and fifth positions.
        /// </summary>
        internal static List<AddressOverlapInfo> FindOverlaps(List<AddressOverlapInfo> overlaps)
        {
            List<string> alreadyAdded = new List<string>();
            List<string> alreadyAddedOverlap = new List<string>();
            List<AddressOverlapInfo> overlapReturned = new List<AddressOverlapInfo>();
            foreach (AddressOverlapInfo overlapInfo in overlaps)
            {
                if (alreadyAdded.Contains(overlapInfo.Value))
                {
                    if (!alreadyAddedOverlap.Contains(overlapInfo.Value))
                    {
                        alreadyAddedOverlap.Add(overlapInfo.Value);
                        overlapReturned.Add(overlapInfo);
                    }

                    continue;
                }

                alreadyAdded.Add(overlapInfo.Value);
            }

            return overlapReturned;
        }

        internal static List<string> GetOccupiedAddresses(List<AddressOverlapInfo> addresses)
        {
            return GetOccupiedAddresses (new List<List<AddressOverlapInfo>> { addresses });
        }

        /// <summary>
        /// Distinct values across all lists, in first-seen order.
        /// </summary>
        internal static List<string> GetOccupiedAddresses(List<List<AddressOverlapInfo>> addressesList)
        {
            List<string> occAddresses = new List<string>();
            foreach (List<AddressOverlapInfo> addresses in addressesList)
            {
                foreach (AddressOverlapInfo addressOverlapInfo in addresses)
                {
                    if (!occAddresses.Contains(addressOverlapInfo.Value))
                    {
                        occAddresses.Add(addressOverlapInfo.Value);
                    }
                }
            }

            return occAddresses;
        }

        /// <summary>
        /// Intersect gives the distinct values of l1 that are also in l2, compared as exact strings
        /// ("02" differs from "2"); ["1","2","2"] with ["2","3"] gives ["2"] and true.
        /// </summary>
        internal static bool CheckOverlap(List<string> l1, List<string> l2, out List<string> overlap)
        {
            overlap = l1.Intersect(l2).ToList();

            return overlap.Count() >= 1;
        }

        /// <summary>
        /// Returns the id attributes of items whose leaf values, read as integers, satisfy the
        /// control condition; items with no values are left out.
        /// </summary>
        internal static List<string> RetrieveItemsToEvaluate(XmlDocument doc, ControlNode controlNode)
        {
            List<string> ret = new List<string>();
            if (controlNode == null || doc == null)
            {
                return ret;
            }

            XmlNodeList itemsList = doc.SelectNodes(controlNode.GetItemLeaf());
            if (itemsList == null || itemsList.Count == 0)
            {
                return ret;
            }

            foreach (XmlNode item in itemsList)
            {
                List<int> controlNodeValues = new List<int>();
                XmlNodeList valuesList = item.SelectNodes(controlNode.Leaf);
                if (valuesList != null && valuesList.Count > 0)
                {
                    foreach(XmlNode value in valuesList)
                    {
                        // Falls back to InnerText, not InnerXml, when the attribute is absent;
                        // Convert.ToInt32 throws on text that is not an integer.
                        string strValue = (controlNode.Attribute != null) && (value.Attributes[controlNode.Attribute] != null) ? value.Attributes[controlNode.Attribute].InnerText : value.InnerText;
                        controlNodeValues.Add(Convert.ToInt32(strValue));
                    }
                }

                if (controlNodeValues.Count > 0 && controlNode.IsControlCondition(controlNodeValues))
                {
                    // Each matching item must carry an "id" attribute.
                    ret.Add(item.Attributes["id"].InnerText);
                }
            }

            return ret;
        }

        /// <summary>
        /// Unlike RetrieveValues, the value always comes from the Leaf under the item, as
        /// InnerText, and only items whose id is in idsToCheck are kept, each paired with that id;
        /// idsToCheck must not be null.
        /// </summary>
        internal static List<DynamicValidationInfos> RetrieveValuesConditioned(XmlDocument doc, NodesIdentifier nid, List<string> idsToCheck)
        {
            List<DynamicValidationInfos> ret = new List<DynamicValidationInfos>();
            if (nid == null || doc == null)
            {
                return ret;
            }

            XmlNodeList itemsList = doc.SelectNodes(nid.GetItemLeaf());
            if (itemsList == null || itemsList.Count == 0)
            {
                return ret;
            }

            foreach (XmlNode item in itemsList)
            {
                XmlNode dataSourceNode = item.SelectSingleNode(nid.Leaf);
                if (dataSourceNode == null)
                {
                    continue;
                }
                string itemId = item.Attributes["id"].InnerText;
                if(idsToCheck.Contains(itemId))
                {
                    string toCheck = (nid.Attribute != null) && (dataSourceNode.Attributes[nid.Attribute] != null) ? dataSourceNode.Attributes[nid.Attribute].InnerText : dataSourceNode.InnerText;
                    ret.Add(new DynamicValidationInfos(itemId, toCheck));
                }
            }

            return ret;
        }



        /// <summary>
        /// Splits addresses into runs of consecutive values. Example: [7,3,4,5,9] sorts to
        /// [3,4,5,7,9] and yields (3,5), (7,7), (9,9). A repeated address has a gap of 0 and stays
        /// in the current run.
        /// </summary>
        private static IEnumerable<AddressGroup> IdentifyContinousAddressesGroup(List<int> addresses)
        {
            if (addresses == null || addresses.Count == 0)
            {
                return new List<AddressGroup>();
            }

            // The sort works in place, so the caller's list is reordered.
            addresses.Sort();            // ordino la lista in ordine crescente, per rendere più immediata la ricerca

            List<AddressGroup> ret = new List<AddressGroup>();
            int currentMin = -1;
            int currentMax = -1;

            for (int i = 0; i < addresses.Count; i++)
            {
                int addr = addresses[i];

                // currentMin below zero marks that no run has started yet.
                if (currentMin < 0)
                {
                    currentMin = addr;
                }
                else
                {
                    // A gap larger than one closes the run at the previous address and opens a new
                    // one.
                    if (addr - currentMax > 1)
                    {
                        ret.Add(new AddressGroup(currentMin, currentMax));
                        currentMin = addr;
                    }
                }

                // The last address always closes the final run.
                if (i == addresses.Count - 1)
                {
                    ret.Add(new AddressGroup(currentMin, addr));
                }

                currentMax = addr;
            }

            return ret;
        }
    }

    /// <summary>
    /// Inclusive range of addresses from Min to Max.
    /// </summary>
    internal sealed class AddressGroup
    {
        internal AddressGroup(int min, int max)
        {
            Min = min;
            Max = max;
        }

        /// <summary>
        /// Lists every address of the range, (3,5) giving 3,4,5; a range with Min above Max gives
        /// an empty list.
        /// </summary>
        internal List<int> GetAddresses()
        {
            if (Min > Max)
            {
                return new List<int>();
            }

            List<int> ret = new List<int>();
            for (int i = Min; i <= Max; i++)
            {
                ret.Add(i);
            }

            return ret;
        }

        internal int Min { get; private set; }
        internal int Max { get; private set; }
    }
}
