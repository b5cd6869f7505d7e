/*
 * Keeps app-wide settings in mutable static fields shared across the assembly; each stays null
 * until some caller assigns it.
 */
using CalraVia.GUIMasterCommon;

namespace calravia.GUIMaster
{
    internal class AppAttributes
    {
        
        internal static string Link;
        internal static string Brand;
        internal static string SoftwareFriendlyName;
        internal static string AppLanguages;
        internal static string ImagePath;
        internal static DeviceInformationBase DeviceInformations;
    }
}
