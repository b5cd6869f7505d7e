using System.Collections.Generic;
using System.Xml;

namespace CalraVia.SdcComponent
{
    /// <summary>
    /// Configuration of a component of the panel: the attributes of its &lt;control&gt; element in the SDC XML
    /// (xmlfilename, linkedTo, ...)
    /// </summary>
    public class SDCComponentConfiguration
    {
        public SDCComponentConfiguration()
        {
            Attributes = new AttributeDictionary();
        }

        public SDCComponentConfiguration(XmlNode node)
            : this()
        {
            foreach (XmlAttribute attribute in node.Attributes)
            {
                Attributes[attribute.Name] = attribute.Value;
            }
        }

        public AttributeDictionary Attributes { get; private set; }

        /// <summary>
        /// Attribute values by name; an absent name gives null
        /// </summary>
        public class AttributeDictionary : Dictionary<string, string>
        {
            public new string this[string key]
            {
                get
                {
                    string value;
                    return TryGetValue(key, out value) ? value : null;
                }
                set { base[key] = value; }
            }
        }
    }
}
