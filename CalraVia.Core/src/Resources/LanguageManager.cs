using System;
using System.IO;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Text;

using CalraVia.Core.Exceptions;

namespace CalraVia.Core.Resources
{
    /// <summary>
    /// Loads the string table of a module for a language.
    /// InitLanguage("SVM.Resources", "SVM.strings.en", "en") reads the manifest resource
    /// "SVM.Resources.SVM.strings.en.txt" of the calling assembly (the file
    /// Resources/SVM.strings.en.txt of a project whose root namespace is SVM), or else the file
    /// SVM.strings.en.txt in the given folder (by default the calling assembly's folder).
    /// A language without a table falls back to English.
    /// </summary>
    public static class LanguageManager
    {
        private const string DefaultLanguage = "en";
        private const string TableExtension = ".txt";

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static TxtResourceManager InitLanguage(string resNamespace, string resName, string lang)
        {
            Assembly caller = Assembly.GetCallingAssembly();
            string dir = String.IsNullOrEmpty(caller.Location) ? null : Path.GetDirectoryName(caller.Location);
            return InitLanguage(caller, resNamespace, resName, lang, dir);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static TxtResourceManager InitLanguage(string resNamespace, string resName, string lang, string dir)
        {
            return InitLanguage(Assembly.GetCallingAssembly(), resNamespace, resName, lang, dir);
        }

        private static TxtResourceManager InitLanguage(Assembly caller, string resNamespace, string resName, string lang, string dir)
        {
            TxtResourceManager rm = Load(caller, resNamespace, resName, dir);

            if (rm == null && !String.IsNullOrEmpty(lang) && lang != DefaultLanguage && resName.EndsWith("." + lang))
            {
                rm = Load(caller, resNamespace, resName.Substring(0, resName.Length - lang.Length) + DefaultLanguage, dir);
            }

            if (rm == null)
            {
                throw new BTException(String.Format("String table {0}.{1} not found", resNamespace, resName));
            }

            return rm;
        }

        private static TxtResourceManager Load(Assembly caller, string resNamespace, string resName, string dir)
        {
            Stream stream = caller.GetManifestResourceStream(resNamespace + "." + resName + TableExtension);
            if (stream == null && !String.IsNullOrEmpty(dir))
            {
                string file = Path.Combine(dir, resName + TableExtension);
                if (File.Exists(file))
                {
                    stream = File.OpenRead(file);
                }
            }

            if (stream == null)
            {
                return null;
            }

            using (StreamReader reader = new StreamReader(stream, Encoding.UTF8))
            {
                return new BTResourceManager(reader);
            }
        }
    }
}
