/*
 * Nineteen language code constants; seventeen are two-letter codes, and the two Chinese variants
 * add a region after an underscore.
 */
namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// Container class for the supported language codes. 
    /// </summary>
    public class LanguageCodes
    {       
        public const string English             = "en";
        public const string Italian             = "it";
        public const string German              = "de";
        public const string French              = "fr";
        /// <summary>
        /// Flemish uses nl, the code for Dutch.
        /// </summary>
        public const string Flemish             = "nl";
        public const string Spanish             = "es";
        public const string Portuguese          = "pt";
        public const string Slovenian           = "sl";
        public const string Romanian            = "ro";
        public const string Slovak              = "sk";
        public const string Hungarian           = "hu";
        public const string Czech               = "cs";
        public const string Croatian            = "hr";
        /// <summary>
        /// These use an underscore, not the hyphen in .NET culture names such as zh-CN, so a direct
        /// comparison with those names does not match.
        /// </summary>
        public const string SimplifiedChinese  = "zh_CN";
        public const string TraditionalChinese = "zh_TW";
        public const string Arabic = "ar";
        public const string Hebrew = "he";
        public const string Hindi = "hi";
        public const string Russian = "ru";
    }
}
