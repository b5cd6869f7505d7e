/*
 * Names two actions for a language change: Nothing and ChangeDevice.
 */
namespace CalraVia.GUIDirector
{
    internal enum OnChangeLanguageAction
    {
        Nothing,
        ChangeDevice
    }
}
