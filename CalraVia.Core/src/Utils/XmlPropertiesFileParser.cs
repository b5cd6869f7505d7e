using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;

using CalraVia.Core.Exceptions;

namespace CalraVia.Core.Utils
{
    /// <summary>
    /// Reads properties (node texts and attributes, by XPath) from an XML file such as appParams.xml
    /// </summary>
    public class XmlPropertiesFileParser
    {
        #region Fields

        private const string AppParamsFileName = "appParams.xml";

        private static readonly object _lock = new object();
        private static XmlPropertiesFileParser _appParamsParser;

        private readonly XmlDocument _document = new XmlDocument();
        private readonly string _path;

        #endregion

        #region Constructors

        public XmlPropertiesFileParser(string path)
        {
            _path = path;
            _document.Load(path);
        }

        #endregion

        #region Static Methods

        /// <summary>
        /// The parser of appParams.xml in the given folder (read once)
        /// </summary>
        public static XmlPropertiesFileParser GetAppParamsParserInstance(string folder)
        {
            lock (_lock)
            {
                string path = Path.Combine(folder, AppParamsFileName);
                if (_appParamsParser == null || _appParamsParser._path != path)
                {
                    _appParamsParser = new XmlPropertiesFileParser(path);
                }
                return _appParamsParser;
            }
        }

        /// <summary>
        /// A property text as a bool: "true"/"1"/"yes" (any case) are true
        /// </summary>
        public static bool GetBoolPropertyValue(string value)
        {
            if (value == null)
            {
                return false;
            }
            value = value.Trim();
            return value == "1" || String.Equals(value, "true", StringComparison.OrdinalIgnoreCase)
                || String.Equals(value, "yes", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// An attribute of a node, or the default value when the node or the attribute is missing
        /// </summary>
        public static string GetAttributeValueFromXMLNode(XmlNode node, string attributeName, string defaultValue)
        {
            if (node == null || node.Attributes == null || node.Attributes[attributeName] == null)
            {
                return defaultValue;
            }
            return node.Attributes[attributeName].Value;
        }

        /// <summary>
        /// A bool attribute of a node, or the default value when the node or the attribute is missing
        /// </summary>
        public static bool GetAttributeValueFromXMLNode(XmlNode node, string attributeName, bool defaultValue)
        {
            string value = GetAttributeValueFromXMLNode(node, attributeName, (string)null);
            return value == null ? defaultValue : GetBoolPropertyValue(value);
        }

        #endregion

        #region Properties

        /// <summary>
        /// The text of the node at the XPath; a BTException when there is no such node
        /// </summary>
        public string GetProperty(string xPath)
        {
            XmlNode node = _document.SelectSingleNode(xPath);
            if (node == null)
            {
                throw new BTException(String.Format("Property {0} not found in {1}", xPath, _path));
            }
            return node.InnerText;
        }

        /// <summary>
        /// The text of the node at the XPath, or the default value
        /// </summary>
        public string GetProperty(string xPath, string defaultValue)
        {
            XmlNode node = _document.SelectSingleNode(xPath);
            return node == null ? defaultValue : node.InnerText;
        }

        public int GetIntProperty(string xPath)
        {
            return Int32.Parse(GetProperty(xPath).Trim());
        }

        /// <summary>
        /// The node text as an int, or the default value when the node is missing or not a number
        /// </summary>
        public int GetIntProperty(string xPath, int defaultValue)
        {
            int value;
            string text = GetProperty(xPath, null);
            return text != null && Int32.TryParse(text.Trim(), out value) ? value : defaultValue;
        }

        public bool GetBoolProperty(string xPath)
        {
            return GetBoolPropertyValue(GetProperty(xPath));
        }

        public bool ExistNode(string xPath)
        {
            return _document.SelectSingleNode(xPath) != null;
        }

        /// <summary>
        /// A bool attribute of the node at the XPath, or the default value
        /// </summary>
        public bool GetNodeAttribute(string xPath, string attributeName, bool defaultValue)
        {
            return GetAttributeValueFromXMLNode(_document.SelectSingleNode(xPath), attributeName, defaultValue);
        }

        /// <summary>
        /// The attribute of every child of the node at the XPath (children without it are skipped)
        /// </summary>
        public string[] GetNodeChildrenAttributeValueList(string xPath, string attributeName)
        {
            return GetNodeChildrenAttributeValueList(xPath, attributeName, null);
        }

        /// <summary>
        /// The attribute of every child of the node at the XPath; children without it give the default
        /// value (or are skipped when it is null)
        /// </summary>
        public string[] GetNodeChildrenAttributeValueList(string xPath, string attributeName, string defaultValue)
        {
            List<string> values = new List<string>();
            XmlNode node = _document.SelectSingleNode(xPath);
            if (node != null)
            {
                foreach (XmlNode child in node.ChildNodes)
                {
                    if (child.NodeType != XmlNodeType.Element)
                    {
                        continue;
                    }
                    string value = GetAttributeValueFromXMLNode(child, attributeName, defaultValue);
                    if (value != null)
                    {
                        values.Add(value);
                    }
                }
            }
            return values.ToArray();
        }

        #endregion
    }
}
