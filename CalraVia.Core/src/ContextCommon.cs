using System;

using CalraVia.Core.Exceptions;
using CalraVia.Core.Utils;

namespace CalraVia.Core
{
    /// <summary>
    /// Helpers for the providers' parameter files
    /// </summary>
    public static class ContextCommon
    {
        /// <summary>
        /// Read a parameter XML file; name tells which parameter gave its path
        /// </summary>
        public static XmlPropertiesFileParser LoadXML(string path, string name)
        {
            try
            {
                return new XmlPropertiesFileParser(path);
            }
            catch (Exception ex)
            {
                throw new BTException(String.Format("Cannot read {0} '{1}': {2}", name, path, ex.Message));
            }
        }

        /// <summary>
        /// A property that must be present and not empty
        /// </summary>
        public static string GetPropertyMandatory(XmlPropertiesFileParser parser, string xpathKey)
        {
            string value = parser.GetProperty(xpathKey, null);
            if (String.IsNullOrEmpty(value))
            {
                throw new BTException(String.Format("Mandatory property {0} is missing", xpathKey));
            }
            return value;
        }
    }
}
