/*
 * Keeps, in static members, the application's settings and one DeviceAttributes per device id for
 * the whole process; other code sets the auto-properties and reads them back. Two values are
 * derived rather than stored: SoftwareNameWithVersion joins SoftwareFriendlyName with the version
 * that SetApplicationVersion builds, and the device attributes are reached only through
 * AddDeviceAttribute and GetDeviceAttribute. Nothing is locked, so concurrent writers share the
 * same static state unguarded.
 */
using System.Collections.Generic;
using CalraVia.GUIMasterCommon;

namespace CalraVia.GUIDirector
{
    /// <summary>
    /// The application's attributes read from appParams.xml (GenericUtilities.GetAppAttributes) and
    /// the attributes of each device it configures.
    /// </summary>
    internal static class AppAttributes
    {
        #region Fields

        /// <summary>
        /// Readonly reference but mutable contents: DependentModulesLocation hands out this same
        /// list, so callers add folders to it directly.
        /// </summary>
        private static readonly List<string> _dependentModulesLocation = new List<string>();
        /// <summary>
        /// Keyed by device id with the dictionary's default ordinal string comparison, so ids
        /// differing only in case are distinct entries.
        /// </summary>
        private static readonly Dictionary<string, DeviceAttributes> _deviceAttributes = new Dictionary<string, DeviceAttributes>();
        /// <summary>
        /// Stays empty until SetApplicationVersion runs, so SoftwareNameWithVersion then ends in a
        /// bare trailing space.
        /// </summary>
        private static string _applicationVersion = string.Empty;

        #endregion

        #region Application

        internal static string SoftwareFriendlyName { get; set; }

        internal static string Brand { get; set; }

        internal static string Link { get; set; }

        internal static string Language { get; set; }

        internal static string TimeZone { get; set; }

        internal static string ImagePath { get; set; }

        internal static GuiMasterVisualMode VisualMode { get; set; }

        internal static MenuItems ActiveMenuItems { get; set; }

        internal static string SdcXmlFileName { get; set; }

        internal static bool ValidityManagerPresent { get; set; }

        internal static OnChangeLanguageAction ChangeLanguageAction { get; set; }

        internal static bool ChangeLanguageRequireUserConfirmation { get; set; }

        internal static int CfgInitializer { get; set; }

        internal static string AppContext { get; set; }

        internal static string PlantRulesXml { get; set; }

        internal static string MultiProjectValidationXml { get; set; }

        internal static string PlantManagerXmlFileName { get; set; }

        internal static string ProjectPassword { get; set; }

        /// <summary>
        /// Friendly name and version, e.g. "CalraVia_Configurator 1.0.0": the name of the application's folders.
        /// </summary>
        internal static string SoftwareNameWithVersion
        {
            // Example: SoftwareFriendlyName "Tool" and version "2.1.5" give "Tool 2.1.5"; a null
            // friendly name formats as an empty string.
            get { return string.Format("{0} {1}", SoftwareFriendlyName, _applicationVersion); }
        }

        /// <summary>
        /// Folders where assemblies that the application cannot resolve are looked for.
        /// </summary>
        internal static List<string> DependentModulesLocation
        {
            get { return _dependentModulesLocation; }
        }

        internal static void SetApplicationVersion(string version, string release, string build)
        {
            // Dot-joins the three parts as given, e.g. ("2", "1", "5") gives "2.1.5"; calling it
            // again replaces the earlier version.
            _applicationVersion = string.Format("{0}.{1}.{2}", version, release, build);
        }

        #endregion

        #region Project XPaths

        internal static string CreatorSwNamePath { get; set; }

        internal static string CreatorSwVerSwPath { get; set; }

        internal static string ProjectAddressBookNamePath { get; set; }

        internal static string ProjectParameterUIDPath { get; set; }

        internal static string ProjectAddressBookUIDPath { get; set; }

        internal static string ProjectPlantTypePath { get; set; }

        internal static string ProjectCallingModePath { get; set; }

        #endregion

        #region Devices

        internal static void AddDeviceAttribute(string deviceId, DeviceAttributes deviceAttributes)
        {
            // The indexer overwrites, so a second call for the same id replaces the first
            // attributes instead of throwing.
            _deviceAttributes[deviceId] = deviceAttributes;
        }

        internal static DeviceAttributes GetDeviceAttribute(string deviceId)
        {
            DeviceAttributes deviceAttributes;
            // An unknown id leaves deviceAttributes null, so callers get null rather than an
            // exception; a null id still throws from the dictionary.
            _deviceAttributes.TryGetValue(deviceId, out deviceAttributes);
            return deviceAttributes;
        }

        #endregion
    }
}
