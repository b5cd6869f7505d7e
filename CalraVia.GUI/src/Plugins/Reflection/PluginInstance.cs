using System.Collections.Generic;
using System.Xml;

namespace CalraVia.GUI.Plugins.Common.Reflection
{
    /// <summary>
    /// A use of a plugin by a parameter: its definition and its own parameters (&lt;par name="..."&gt;value&lt;/par&gt;)
    /// </summary>
    public class PluginInstance
    {
        public PluginInstance(PluginDefinition definition, XmlNodeList parNodes, PluginReflectionHelper helper)
        {
            Definition = definition;
            Helper = helper;
            Parameters = new Dictionary<string, string>();
            if (parNodes != null)
            {
                foreach (XmlNode par in parNodes)
                {
                    string name = par.Attributes["name"] == null ? par.Name : par.Attributes["name"].Value;
                    Parameters[name] = par.InnerText;
                }
            }
        }

        public PluginDefinition Definition { get; private set; }
        public PluginReflectionHelper Helper { get; private set; }
        public Dictionary<string, string> Parameters { get; private set; }

        /// <summary>
        /// The plugin takes its value as a list of values (SetValues) instead of XML text
        /// </summary>
        public bool PluginUseSetValues { get; set; }
    }
}
