using System.Globalization;

namespace CalraVia.SdcComponent
{
    /// <summary>
    /// Helpers shared by the components
    /// </summary>
    public static class SDCCommonUtils
    {
        /// <summary>
        /// The three-letter ISO 639-2 code of a language code ("it" gives "ita"); the code itself when unknown
        /// </summary>
        public static string ConvertLangIso(string langCode)
        {
            try
            {
                return new CultureInfo(langCode).ThreeLetterISOLanguageName;
            }
            catch (CultureNotFoundException)
            {
                return langCode;
            }
        }
    }
}
