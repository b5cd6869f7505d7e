/*
 * Holds one component entry read from XML: its name attribute, the text of its path and namespace
 * children, and the text of each properties/property node. ParseComponent builds instances, and
 * Equals treats two entries as equal when their names match.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.SDC.Utility;
using CalraVia.SDC.Localization;

// ReSharper disable once CheckNamespace

namespace CalraVia.SDC.Model {
    /* Il componente all'interno di uno step */

    internal class Component {
        #region Obbligatori

        private const string nameAttribute = "name";
        private const string pathSubLeaf = "path";
        private const string namespaceSubLeaf = "namespace";

        #endregion Obbligatori

        #region Proprietà

        internal string Name { get; set; }
        internal string Path { get; set; }
        internal string NameSpace { get; set; }
        internal List<string> Properties { get; set; }
        private const string propertiesXPath = "properties/property";

        #endregion Proprietà

        #region Static method

        /// <summary>
        /// Any failure while reading the node, such as a missing name attribute or a missing path
        /// or namespace child, becomes a BTException with a localized message. The original
        /// exception is not kept.
        /// </summary>
        internal static Component ParseComponent(XmlNode node) {
            List<String> properties;
            XmlNodeList theNodes;
            Component temp;

            try {
                properties = new List<string>();
                theNodes = node.SelectNodes(propertiesXPath);
                // With no property nodes, Properties is an empty list rather than null.
                if (theNodes != null && theNodes.Count != 0) {
                    foreach (XmlNode itemNode in theNodes) {
                         properties.Add(itemNode.InnerText);
                    }
                }
            
                temp = new Component {
                    Name = node.Attributes[nameAttribute].Value,
                    NameSpace = node.SelectSingleNode(namespaceSubLeaf).InnerText,
                    Path = node.SelectSingleNode(pathSubLeaf).InnerText,
                    Properties = properties
                };

            } catch {
                throw new BTException(Localize.GetString("err.componentsNodeNotValid"));
            }

            return temp;
        }

        #endregion Static method

        #region Overriden Object methods

        public override bool Equals(object obj) {
            if(!(obj is Component)) {
                return false;
            }

            Component temp = obj as Component;

            // Only Name is compared; Path, NameSpace and Properties are ignored.
            return temp.Name.Equals(this.Name);
        }

        #endregion Overriden Object methods
    }
}
