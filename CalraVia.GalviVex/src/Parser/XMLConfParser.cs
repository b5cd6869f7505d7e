/*
 * Moves configuration values between an XmlDocument and the Entities model, finding nodes by XPath
 * strings held in the model. ReadAll fills each single-parameter leaf from its node, then rebuilds
 * the tab pages and grid entities of every dynamic node. WriteDynamicNodeToXml goes the other way
 * for one dynamic node by replacing its item or tabPage children. SetLeaf, ReadLeaf and
 * WriteDynamicNodeToXml wrap failures in a BTException that carries a localized parsing message
 * plus the original message.
 */
using CalraVia.GalviVex.Model;
using CalraVia.Core;
using CalraVia.Core.Exceptions;
using CalraVia.GalviVex.Localization;
using System;
using System.Collections.Generic;
using System.Xml;

namespace CalraVia.GalviVex.Parser
{
    internal class XMLConfParser
    {
        internal static void ReadAll(Entities e, XmlDocument projectXml)
        { 
            // Returning here on an empty leaf list also skips reading the dynamic nodes.
            List<string> allLeafs = e.GetAllLeaf();

            if (allLeafs.Count <= 0)
            {
                return;
            }

            List<Model.Parameter> parameters;
            string value = "";
                foreach (string leaf in allLeafs)
                {
                    parameters = e.GetLeafParameters(leaf);

                    // A leaf with no parameter, or with more than one, is left unchanged; only a
                    // leaf with exactly one parameter gets the trimmed inner XML of its node.
                    if (parameters.Count > 0)
                    {
                        if (parameters.Count == 1)
                        {
                            value = ReadLeaf(projectXml, leaf);
                            parameters[0].Value = value;
                        }
                    }

                }

          ReadAllDynamicNodesInfos(e, projectXml);
        }

        /// <summary>
        /// A null or empty leaf path does nothing. The value replaces the node's InnerXml, so it is
        /// parsed as markup: text containing &lt; or &amp; must arrive escaped, or the resulting
        /// XmlException is wrapped. A missing node or a null value also ends in the wrapped
        /// BTException.
        /// </summary>
        public static void SetLeaf(XmlDocument doc, string leaf, string value)
        
        {
            try
            {
                if(string.IsNullOrEmpty(leaf))
                {
                    return;
                }
                XmlNode leafNode = doc.SelectSingleNode(leaf);
                if(leafNode == null)
                {
                    throw new BTException("Leaf node not founf: "+leaf); 
                }
                leafNode.InnerXml = value.ToString();
                                
            }
            catch (Exception ex)
            {
                throw new BTException(Localize.GetString("err.confXMLParsingError") + "\n"
                    + Localize.GetString("err.exceptionMsg") + ex.Message);
            }
        }

        /// <summary>
        /// Loads the file with no XmlResolver, so external resources named in the document are not
        /// fetched, then returns the InnerText of every node matching path, in document order. No
        /// match gives an empty list, and load and XPath errors are not caught here.
        /// </summary>
        public static List<string> ReadValues(string xmlFileName, string path)
        {
            List<string> list = new List<string>();

            XmlReader reader = null;
            XmlDocument doc = new XmlDocument();

  
               
                using (XmlTextReader r = new XmlTextReader(xmlFileName))
                {
                    r.XmlResolver = null;
                    reader = r;
                    doc.Load(reader);
                }
                XmlNodeList nl = doc.SelectNodes(path);
                foreach (XmlNode n in nl)
                {
                    if (n != null)
                    {
                        list.Add(n.InnerText);
                    }
                }
            return list;
        }

        /// <summary>
        /// InnerXml keeps child markup and is only trimmed: &lt;port&gt; 502 &lt;/port&gt; gives
        /// "502". A missing node leaves node null, and the resulting NullReferenceException is
        /// wrapped in BTException like any XPath error.
        /// </summary>
        public static string ReadLeaf(XmlDocument projectXml, string leaf)
        {
            string value = "";
            
            try
            {
                XmlNode node = projectXml.SelectSingleNode(leaf);
                value = node.InnerXml.Trim();
            }
            catch (Exception ex)
            {
                throw new BTException(Localize.GetString("err.confXMLParsingError") + "\n"
                    + Localize.GetString("err.exceptionMsg") + ex.Message);
            }
            return value;
        }

        /// <summary>
        /// Entities are appended to DynamicEntities. Arguments are evaluated left to right, so
        /// GetNextEntityOrder runs before NextEntityId is read and incremented, and ids keep rising
        /// across all tab pages of a node.
        /// </summary>
        private static void ReadAllDynamicNodesInfos(Entities e, System.Xml.XmlDocument projectXml)
        {
            List<DynamicNode> dynamicNodes = e.GetAllDynamicNodes();
         

            GridEntity gridEntity;

            foreach (DynamicNode dn in dynamicNodes)
            {
                if (dn.Editing.ManageTabs)
                {   
                    // Tabbed SubGrids
                    foreach (XmlNode itemTabPageNode in projectXml.SelectNodes(string.Format("{0}/{1}", dn.DataSource, "tabPage")))
                    {
                        // The post-increment gives this page the current NextTabId and advances it
                        // for the next page.
                        PMTabPage pmTabPage = XMLConfParser.ParseTabPageNode(itemTabPageNode, dn.NextTabId++, dn.GetNextTabOrder());
                        dn.AddTabPage(pmTabPage);
                        
                        //read tabPage's items nodes
                        foreach (XmlNode item in itemTabPageNode.SelectNodes("item"))
                        {
                            gridEntity = new GridEntity(dn.EntityModel, item, dn.GetNextEntityOrder(), dn.NextEntityId++);
                            gridEntity.TabPageId = pmTabPage.Id;
                            dn.DynamicEntities.Add(gridEntity);
                        }
                    }
                }
                else
                {
                    //read subGrids' items nodes
                    foreach (XmlNode item in projectXml.SelectNodes(string.Format("{0}/{1}", dn.DataSource, "item")))
                    {
                        gridEntity = new GridEntity(dn.EntityModel, item, dn.GetNextEntityOrder(), dn.NextEntityId++);
                        dn.DynamicEntities.Add(gridEntity);
                    }
                }
            }
        }

        /// <summary>
        /// Only the name attribute is read; the caller supplies id and order. A tabPage element
        /// without a name stops the whole read with a BTException.
        /// </summary>
        private static PMTabPage ParseTabPageNode(XmlNode node, int id, int order)
        {
            string mandatoryAttrName = "name";

            //check mandatory attr
            if (node.Attributes[mandatoryAttrName] == null)
            {
                throw new BTException(String.Format(Localize.GetString("err.AttributeMandatory"), mandatoryAttrName));
            }

            string name = node.Attributes[mandatoryAttrName].Value;

            PMTabPage tabPage = new PMTabPage(id, name, order);
          
            return tabPage;
        }

        /// <summary>
        /// Returns false without changes when the document, the node or its data source path is
        /// missing; throws when the path matches no node.
        /// </summary>
        internal static bool WriteDynamicNodeToXml(XmlDocument projectXml, DynamicNode dynamicNode)
        {
            try
            {
                if ( projectXml == null || dynamicNode == null || string.IsNullOrEmpty(dynamicNode.DataSource))
                {
                    return false;
                }
                //il dn è sul datasource?
                XmlNode dataSourceNode = projectXml.SelectSingleNode(dynamicNode.DataSource);
                if (dataSourceNode == null)
                {
                    throw new BTException("DataSource node not found: " + dynamicNode.DataSource);
                }
                // Delete all of its children nodes
                string xmlChangeType = "item";
                // Only children named tabPage, or item when tabs are not managed, are removed, and
                // any other child of the data source stays. Removing from the end keeps the
                // remaining indexes in the list valid.
                if (dynamicNode.Editing.ManageTabs)
                {
                    xmlChangeType = "tabPage";
                }
                XmlNodeList childNodes = dataSourceNode.SelectNodes(xmlChangeType);
                if (childNodes != null)
                {
                    for (int i = childNodes.Count - 1; i >= 0; i--)
                    {
                        dataSourceNode.RemoveChild(childNodes[i]);
                    }
                }
                // Aggiunta di nuovi nodi
                string newDynamicNodeDataSourceXml = dynamicNode.ToXml();
              
                //set dataSourceNode innerXml
                string oldInnerXml = dataSourceNode.InnerXml;
                // Example: a data source holding <count/> and two items ends up as <count/>, a
                // newline, then the ToXml output. Setting InnerXml reparses the whole content, so
                // ToXml must return well-formed fragments.
                string newInnerXml = (string.IsNullOrEmpty(oldInnerXml)) ?
                  newDynamicNodeDataSourceXml : oldInnerXml + Environment.NewLine + newDynamicNodeDataSourceXml;

                dataSourceNode.InnerXml = newInnerXml;
                return true;
             }
            catch (Exception ex)
            {
                // A BTException, such as the missing data source one, is rethrown unwrapped; any
                // other exception gets the localized parsing message.
                if (ex is BTException)
                {
                    throw ex;
                }
                else
                {
                    throw new BTException(Localize.GetString("err.confXMLParsingError") + "\n" + Localize.GetString("err.exceptionMsg") + ex.Message);
                }
            }
        }
    }
}
