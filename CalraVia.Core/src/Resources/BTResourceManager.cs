using System.IO;

namespace CalraVia.Core.Resources
{
    /// <summary>
    /// The string table of a module, as LanguageManager.InitLanguage loads it
    /// </summary>
    public class BTResourceManager : TxtResourceManager
    {
        public BTResourceManager(TextReader reader)
            : base(reader)
        {
        }
    }
}
