using CalraVia.Core.Resources;

namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>
    /// A component that relabels itself when the language changes
    /// </summary>
    public interface ILanguageChangeable
    {
        void ChangeLanguage(string langCode, TxtResourceManager newMasterRes);
    }
}
