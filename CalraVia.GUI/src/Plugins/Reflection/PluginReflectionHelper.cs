using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Xml;

namespace CalraVia.GUI.Plugins.Common.Reflection
{
    /// <summary>
    /// Loads the plugins declared in a configuration from the assemblies of a folder
    /// </summary>
    public class PluginReflectionHelper
    {
        private readonly string _assemblyDir;
        private readonly Dictionary<string, PluginDefinition> _definitions = new Dictionary<string, PluginDefinition>();

        public PluginReflectionHelper(string assemblyDir, XmlNodeList pluginNodes)
        {
            _assemblyDir = assemblyDir;
            if (pluginNodes != null)
            {
                foreach (XmlNode node in pluginNodes)
                {
                    PluginDefinition def = new PluginDefinition(node);
                    if (def.Type != null)
                    {
                        _definitions[def.Type] = def;
                    }
                }
            }
        }

        /// <summary>
        /// The definition of a plugin type, null when the configuration does not declare it
        /// </summary>
        public PluginDefinition GetPluginDefinition(string type)
        {
            PluginDefinition def;
            return _definitions.TryGetValue(type, out def) ? def : null;
        }

        /// <summary>
        /// Creates a plugin: the class is built with a constructor taking (Dictionary&lt;string,object&gt; callerParameters,
        /// Dictionary&lt;string,string&gt; pluginParameters) or with no argument.
        /// </summary>
        public bool CreatePlugin(PluginInstance instance, Dictionary<string, object> callerParameters, out object plugin, out Exception exception)
        {
            plugin = null;
            exception = null;
            try
            {
                if (instance == null || instance.Definition == null)
                {
                    return false;
                }
                PluginDefinition def = instance.Definition;
                Assembly assembly = Assembly.LoadFrom(Path.Combine(_assemblyDir, def.AssemblyName));
                Type type = assembly.GetType(def.ClassName, true);
                ConstructorInfo ctor = type.GetConstructor(new Type[] { typeof(Dictionary<string, object>), typeof(Dictionary<string, string>) });
                plugin = ctor != null
                    ? ctor.Invoke(new object[] { callerParameters, instance.Parameters })
                    : Activator.CreateInstance(type);
                return true;
            }
            catch (Exception ex)
            {
                exception = ex;
                return false;
            }
        }
    }
}
