/*
 * Reads the type, assembly and class attributes of a plugin XML node into read-only properties,
 * leaving a property null when its attribute is absent.
 */
using System.Xml;

namespace CalraVia.GUI.Plugins.Common.Reflection
{
    /// <summary>
    /// A plugin declared in a configuration: &lt;plugin type="..." assembly="..." class="..."/&gt;
    /// </summary>
    public class PluginDefinition
    {
        internal PluginDefinition(XmlNode node)
        {
            Type = GetAttribute(node, "type");
            AssemblyName = GetAttribute(node, "assembly");
            ClassName = GetAttribute(node, "class");
        }

        public string Type { get; private set; }
        public string AssemblyName { get; private set; }
        public string ClassName { get; private set; }

        private static string GetAttribute(XmlNode node, string name)
        {
            // Indexing Attributes by a missing name gives null, so that case is checked before
            // Value is read.
            return node.Attributes[name] == null ? null : node.Attributes[name].Value;
        }
    }
}
