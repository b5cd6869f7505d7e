/*
 * Holds the settings of one device type: its type, extra-file rules, file names, protocol objects,
 * ranges and the XPaths of its project values, all set by other code. DeviceFolder and
 * CfgRestoreFolder are computed on each read from SdcXmlFileName and the folder of the executing
 * assembly, so they follow any later change to SdcXmlFileName.
 */
using System.IO;
using System.Reflection;
using CalraVia.GUIDirector.Protocol.ProtocolInfos;
using CalraVia.GUIDirector.Utilities;
using CalraVia.Protocol.ProtocolManager.Model;
using CalraVia.SVM.Model;

namespace CalraVia.GUIDirector
{
    /// <summary>
    /// Attributes of one device type, read from appParams/devices/device.
    /// </summary>
    internal class DeviceAttributes
    {
        #region Device

        internal DeviceTypeIdentifier DeviceType { get; set; }

        internal ExtraFilesWithRules ExtraFilesWithRules { get; set; }

        internal string SdcXmlFileName { get; set; }

        internal string SvmXmlFileName { get; set; }

        internal string Conf2PrjFileName { get; set; }

        internal string Prj2ConfFileName { get; set; }

        internal bool LocalizerPresent { get; set; }

        internal bool ManageProjectFile { get; set; }

        internal ManagedProtocolProvider Protocol { get; set; }

        internal ProtocolInfos ProtocolInformations { get; set; }

        internal string DwnRange { get; set; }

        internal string UplRange { get; set; }

        internal string UpdRange { get; set; }

        /// <summary>
        /// The device's data folder beside the program: the folder of its SDC XML (conversion rules, default project).
        /// </summary>
        internal string DeviceFolder
        {
            get
            {
                // Example: program in C:\App and SdcXmlFileName "devices\A\sdc.xml" give
                // C:\App\devices\A; an absolute SdcXmlFileName wins over the program folder, and a
                // null one makes Path.Combine throw.
                return Path.GetDirectoryName(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), SdcXmlFileName));
            }
        }

        /// <summary>
        /// The files that restore the device's configuration: cfgRestore in the device's data folder.
        /// </summary>
        internal string CfgRestoreFolder
        {
            // Derived from DeviceFolder on each read, so it is always the cfgRestore subfolder
            // beside the device's SDC XML.
            get { return Path.Combine(DeviceFolder, "cfgRestore"); }
        }

        #endregion

        #region Project XPaths

        internal string ProjectNamePath { get; set; }

        internal string DeviceLangPath { get; set; }

        internal string TimeZonePath { get; set; }

        internal string DeviceTypePath { get; set; }

        internal string PEEnabledPath { get; set; }

        internal string PEBaseAddressPath { get; set; }

        internal string PELowAddressPath { get; set; }

        internal string PEHighAddressPath { get; set; }

        internal string PIEnabledPath { get; set; }

        internal string PIBaseAddressPath { get; set; }

        internal string PILowAddressPath { get; set; }

        internal string PIHighAddressPath { get; set; }

        #endregion
    }
}
