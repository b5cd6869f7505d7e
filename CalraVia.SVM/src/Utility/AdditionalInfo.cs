/*
 * Describes where an extra piece of data sits relative to a node: in an attribute or in a child
 * node, named by ElementName. The parameterless constructor defaults to the id attribute.
 * TypeParser converts configuration text to the type, and GetValue reads the data from a given
 * node.
 */
using System;
using System.Text;
using System.Xml;
using CalraVia.SVM.Localization;
using CalraVia.Core.Exceptions;

namespace CalraVia.SVM.Utility
{
    /// <summary>
    /// Class to manage addtional info in NodesIdentifier
    /// </summary>
    internal class AdditionalInfo
    {
        #region const

        private const string _attribute = "attribute";
        private const string _subnode = "subnode";
        private const string _id = "id";

        #endregion

        #region #

        internal AdditionalInfoType InfoType
        {
            get;
            set;
        }

        internal string ElementName
        {
            get;
            set;
        }

        #endregion

        #region constructors

        internal AdditionalInfo()
        {
            InfoType = AdditionalInfoType.Attribute;
            ElementName = _id;
        }

        internal AdditionalInfo(AdditionalInfoType infoType, string elementName)
        {
            InfoType = infoType;
            ElementName = elementName;
        }

        #endregion

        #region methods

        internal static AdditionalInfoType TypeParser(string s)
        {
            // Matching ignores case and surrounding spaces, so " SubNode " maps to SubNode; any
            // other text throws BTException.
            switch (s.ToLower().Trim())
            {
                case _attribute:
                    return AdditionalInfoType.Attribute;
                case _subnode:
                    return AdditionalInfoType.SubNode;
                default:
                    throw new BTException(Localize.GetString("err.AdditionalInfoTypeNotValid", s));
            }
        }

        internal string GetValue(XmlNode n)
        {
            switch (InfoType)
            {
                case AdditionalInfoType.Attribute:
                    // When the node lacks the attribute, the indexer returns null, so reading
                    // .Value then throws NullReferenceException.
                    return n.Attributes[ElementName].Value;
                case AdditionalInfoType.SubNode:
                    // InnerXml keeps child markup, unlike InnerText; a missing child node throws
                    // NullReferenceException.
                    return n.SelectSingleNode(ElementName).InnerXml;
                default:
                    return null;
            }
        }

        #endregion
    }
}
