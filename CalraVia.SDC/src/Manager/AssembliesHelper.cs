/*
 * Loads component assemblies from paths resolved against the folder of the assembly that contains
 * this class, caching each one under the path text it was given. It then creates an instance of a
 * named type from the loaded set, so assemblies must be loaded before LoadComponent can find
 * anything in them.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;

namespace CalraVia.SDC.Manager
{
    /// <summary>
    /// Loads the components' assemblies (paths relative to the folder of this assembly) and creates the components
    /// </summary>
    internal class AssembliesHelper
    {
        private readonly Dictionary<string, Assembly> _assemblies = new Dictionary<string, Assembly>();

        internal void LoadAssembly(string path)
        {
            // A path already loaded returns at once; the cache key is the text as passed, before
            // it is combined with the folder.
            if (_assemblies.ContainsKey(path))
            {
                return;
            }
            // Relative paths are resolved against this assembly's folder, while Path.Combine
            // returns a rooted path unchanged.
            string fullPath = Path.Combine(Path.GetDirectoryName(typeof(AssembliesHelper).Assembly.Location), path);
            _assemblies.Add(path, Assembly.LoadFrom(fullPath));
        }

        /// <summary>
        /// Creates the component namespace.name with the constructor that takes the arguments
        /// </summary>
        internal bool LoadComponent(string name, string nameSpace, object[] args, out object component, out Exception exception)
        {
            component = null;
            exception = null;
            string typeName = String.Format("{0}.{1}", nameSpace, name);
            // Only the first assembly that defines the type is tried, and a failing constructor
            // there ends the search with false.
            foreach (Assembly assembly in _assemblies.Values)
            {
                Type type = assembly.GetType(typeName);
                if (type == null)
                {
                    continue;
                }
                try
                {
                    component = Activator.CreateInstance(type, args);
                    return true;
                }
                catch (TargetInvocationException ex)
                {
                    // Activator wraps constructor exceptions, so the inner one is reported to show
                    // the component's own error.
                    exception = ex.InnerException;
                    return false;
                }
                catch (Exception ex)
                {
                    exception = ex;
                    return false;
                }
            }
            // When no loaded assembly defines the type, the result is false with a null exception,
            // which lets callers tell this case from a failed constructor.
            return false;
        }
    }
}
