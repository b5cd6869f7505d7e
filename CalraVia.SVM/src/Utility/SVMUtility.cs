using CalraVia.Core.Validation.ProjectsValidity;
using System;
using System.Collections.Generic;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.SVM.Localization;

namespace CalraVia.SVM.Utility
{
    /// <summary>
    /// Collection of the utility functions used by validator.
    /// </summary>
    internal class SVMUtility
    {
        /// <summary>
        /// Returns document part selected by received node identifier.
        /// </summary>
        /// <param name="sourceDoc">Document from which selects nodes.</param>
        /// <param name="id">Node identifier use for select nodes from document.</param>
        /// <returns>Collection describs nodes selected by expression.</returns>
        internal static XmlNodeList RetrieveNodeList(XmlDocument sourceDoc, NodesIdentifier id)
        {
            return sourceDoc.SelectNodes(id.Leaf);
        }
        /// <summary>
        /// Returns a collection with dynamic validation info reading the values of a node identified by xpath.
        /// </summary>
        /// <param name="doc">Document from with select parts.</param>
        /// <param name="id">Identifier to select parts of document.</param>
        /// <returns>Collection of DynamicValidationInfos.</returns>
        internal static List<DynamicValidationInfos> RetrieveValues(XmlDocument doc, NodesIdentifier id)
        {
            return RetrieveValues(doc, id, false);
        }
       
        /// <summary>
        /// Returns a collection with dynamic validation info reading the values of a node identified by xpath. Provides an option for select shallow copy or xmlnode.
        /// </summary>
        /// <param name="doc">Document from with select parts.</param>
        /// <param name="id">Identifier to select parts of document.</param>
        /// <param name="returnXmlNodeIfNotDataSource">Specify if select shallow copy of xmlNode or result tipe in dynamic validation info.</param>
        /// <returns>Collection of DynamicValidationInfos.</returns>
        internal static List<DynamicValidationInfos> RetrieveValues(XmlDocument doc, NodesIdentifier id, bool returnXmlNodeIfNotDataSource)
        {
            return RetrieveValues(doc, id, returnXmlNodeIfNotDataSource, null);
        }

        /// <summary>
        /// Returns a collection with dynamic validation info reading the values of a node identified by xpath. Provides an option for select shallow copy or xmlnode.
        /// </summary>
        /// <param name="doc">Document from with select parts.</param>
        /// <param name="id">Identifier to select parts of document.</param>
        /// <param name="returnXmlNodeIfNotDataSource">Specify if select shallow copy of xmlNode or result tipe in dynamic validation info.</param>
        /// <param name="dataSource">Operational code base xpath.</param>
        /// <returns>Collection of DynamicValidationInfos.</returns>
        internal static List<DynamicValidationInfos> RetrieveValues(XmlDocument doc, NodesIdentifier id, bool returnXmlNodeIfNotDataSource,
                                                                    string[] dataSource)
        {
            var result = new List<DynamicValidationInfos>();

            if (doc == null)
            {
                return result;
            }

            XmlNodeList nodeList = null;
            string operationalCodeBaseXPath = (dataSource == null || dataSource.Length == 0) ? string.Empty : string.Format("{0}/",dataSource[0]);

            XmlNode node = null;
            if (id.DataSource != null)
            {
                nodeList = doc.SelectNodes(string.Format("{0}{1}",operationalCodeBaseXPath, id.DataSource));
            }
            else if (id.Item != null)
            {
                nodeList = doc.SelectNodes(id.Leaf);
            }
            else
            {
                node = doc.SelectSingleNode(id.Leaf);
                if (node != null)
                {
                    nodeList = node.ParentNode.SelectNodes(node.Name);
                }
            }

            if (returnXmlNodeIfNotDataSource && node != null && id.DataSource == null)
            {
                result.Add(new DynamicValidationInfos { Id = node.Name, Value = node.InnerText });
            }
            else if (nodeList != null)
            {
                foreach (XmlNode loopNode in nodeList)
                {
                    if (dataSource != null && dataSource.Length > 0 &&
                        (loopNode.SelectSingleNode(dataSource[0]) == null ||
                         loopNode.SelectSingleNode(dataSource[0]).SelectSingleNode(id.Attribute) == null))
                    {
                        continue;
                    }

                    DynamicValidationInfos info;
                    XmlAttribute xmlAttribute;
                    XmlNode item;
                    string itemId;
                    switch (id.AdditionalInfos[0].InfoType)
                    {
                        case AdditionalInfoType.Undefined:
                            xmlAttribute = loopNode.Attributes[id.Attribute];
                            info = new DynamicValidationInfos
                                       {
                                           Id = xmlAttribute == null ? null : xmlAttribute.Value,
                                           Value = (id.UseTab) ? NormalizeLeafValue(GetLeafValue(loopNode,id)) : GetLeafValue(loopNode,id)
                                       };
                            result.Add(info);
                            break;
                        case AdditionalInfoType.Item:
                            var items = loopNode.SelectNodes(id.Item);

                            foreach (XmlNode originalNode in items)
                            {
                                item = originalNode;
                                if(item == null ||  item.Attributes == null || item.Attributes.Count == 0)
                                        continue;
                                else
                                    item = item.SelectSingleNode(".");
                                itemId = item.Attributes[id.Attribute] == null ? null : item.Attributes[id.Attribute].Value;

                                switch (id.AdditionalInfos[0].ElementName)
                                {
                                    case "self":
                                        info = new DynamicValidationInfos
                                                        {
                                                            Id = itemId,
                                                            Value = (id.UseTab) ? NormalizeLeafValue(GetLeafValue(loopNode, id)) : GetLeafValue(loopNode, id)
                                                        };
                                        break;
                                    default:
                                        info = new DynamicValidationInfos
                                        {
                                            Id = itemId,
                                            Value = loopNode.SelectSingleNode(id.AdditionalInfos[0].ElementName) == null ? string.Empty : loopNode.SelectSingleNode(id.AdditionalInfos[0].ElementName).InnerText
                                        };
                                        break;
                                }
                                result.Add(info);
                            }
                            break;
                        default:
                            xmlAttribute = loopNode.Attributes[id.Attribute];
                            info = new DynamicValidationInfos
                            {
                                Id = xmlAttribute == null ? null : xmlAttribute.Value,
                                Value = (id.UseTab) ? NormalizeLeafValue(GetLeafValue(loopNode, id)) : GetLeafValue(loopNode, id)
                            };
                            result.Add(info);
                            break;
                    }
                }
            }

            return result;
        }

        #region Private Methods

        /// <summary>
        /// Normalize leaf value...
        /// </summary>
        /// <param name="value">Value to normalize.</param>
        /// <returns>Normalized value.</returns>
        internal static string NormalizeLeafValue(string value)
        {
            if (string.IsNullOrEmpty(value))
            {
                return value;
            }


            return value.Trim();
        }

        #endregion
        /// <summary>
        /// Gets value from LeafXmlNode by identifier. 
        /// </summary>
        /// <param name="loopNode">Node to search.</param>
        /// <param name="id">Identifier </param>
        /// <returns></returns>
        private static string GetLeafValue(XmlNode loopNode,NodesIdentifier id)
        {
            if (loopNode == null || loopNode.Attributes == null || loopNode.Attributes.Count == 0)
                return string.Empty;

            XmlNode child = id.Attribute == null ? loopNode : loopNode.SelectSingleNode(id.Attribute);
            if (child == null)
                return id.GetWrongAttribute();
            string leaf = child.InnerText;
            return GetRightSubString(leaf, id);

        }

        /// <summary>
        /// gets right substring on index.
        /// </summary>
        /// <param name="input">input string from wich get substring.</param>
        /// <param name="id">index data.</param>
        /// <returns></returns>
        internal static string GetRightSubString(string input, NodesIdentifier id)
        {
            if(string.IsNullOrEmpty(input))
            {
                return input;
            }
            if (id.End == 0 && id.Start == 0 || input.Length == 0)
                return input;

            int endLength = (input.Length < id.End || id.End == 0) ? input.Length - 1 : id.End-1;
            int lenght = endLength - id.Start + 1;
            if (lenght <= 0) return input;
            string result = id.SubstringOperationDirection == SubstringOperation.FromStartToEnd ? input.Substring(id.Start, lenght) : input.Substring(input.Length - endLength - 1, lenght).ToLower() ;
            return result;
        }


       
    }
}
