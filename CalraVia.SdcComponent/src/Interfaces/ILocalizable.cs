using System.Collections.Generic;

namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>
    /// A component that takes extra localization strings from the panel
    /// </summary>
    public interface ILocalizable
    {
        void SetLocalizationString(List<string> locStrings);
    }
}
