/*
 * Runs a firmware update from a service pack. The pack is first extracted into
 * tmpFolder/servicePack, its manifest is read, and the manifest's provider decides what writes the
 * device. The three serial providers get the pack path, the password and the current COM port, and
 * their log, progress and question events are forwarded to the ProtocolManager; without a
 * provider, the work goes to BTESUOperations with the extracted folder.
 */
using System.IO;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Protocol.ProtocolManager.Model;
using CalraVia.Protocol.ServicePackManager.Providers;

namespace CalraVia.Protocol.ProtocolManager.Operations
{
    /// <summary>
    /// A firmware update from a service pack. The pack's servicepack.xml names, under
    /// device/provider, the provider that writes a device on a serial line (PIProvider,
    /// SecurityAccessThermoProvider, AccessProvider; for the last two device/searchName names the
    /// .mot file and device/servicePackProvider the pack's layout); a pack without one goes to a
    /// network device as files (BTESU).
    /// </summary>
    internal static class FirmwareOperations
    {
        internal const string ManifestFileName = "servicepack.xml";

        internal static void UpdateFirmware(ProtocolManager manager, SingleDeviceInfo device, ProtocolOperationInfo operation,
            string servicePackPassword, string tmpFolder, short logLevel)
        {
            // Without a pack path nothing is extracted and the update fails at once.
            if (string.IsNullOrEmpty(device.ServicePackFullPath))
                throw new BTException(BTException.glcErrInvalDevConfigParam, "No service pack given");
            string packFolder = Path.Combine(tmpFolder, "servicePack");
            ServicePackManager.ServicePackManager.GetFilePathname(ServicePackProvider.FileSystem,
                device.ServicePackFullPath, servicePackPassword, packFolder, true, null);

            string manifest = Path.Combine(packFolder, ManifestFileName);
            var doc = new XmlDocument();
            // A pack without a manifest leaves the document empty, so every Value below returns
            // null and the update takes the network path.
            if (File.Exists(manifest))
                doc.Load(manifest);
            string provider = Value(doc, "device/provider");
            string searchName = Value(doc, "device/searchName");
            // Only the exact text ICOMMPASS selects that layout; any other value, or none, means
            // FileSystem.
            ServicePackProvider layout = Value(doc, "device/servicePackProvider") == "ICOMMPASS" ? ServicePackProvider.ICOMMPASS : ServicePackProvider.FileSystem;
            int comPort = manager.CurrentProtocolProvider.ComPortNum;

            string destinationFolder = Path.Combine(tmpFolder, "firmware");
            switch (provider)
            {
                case "PIProvider":
                    var pi = new CalraVia.Protocol.Providers.PIProvider.PIProvider();
                    pi.Logging += (level, msg) => manager.Report(msg);
                    pi.ErrorMsgToCaller += (id, value, max) => manager.Progress(value, max);
                    pi.AskingIfContinueToCaller += (id, msg) => manager.AskIfContinue(msg);
                    // PIProvider always gets the FileSystem layout and the manifest path, not
                    // searchName.
                    pi.UpdateFirmware(ServicePackProvider.FileSystem, device.ServicePackFullPath, servicePackPassword,
                        destinationFolder, true, manifest, logLevel, comPort, false);
                    break;
                case "SecurityAccessThermoProvider":
                    var sat = new CalraVia.Protocol.Providers.SecurityAccessThermoProvider.SecurityAccessThermoProvider();
                    sat.Logging += (level, msg) => manager.Report(msg);
                    sat.ErrorMsgToCaller += (id, value, max) => manager.Progress(value, max);
                    string error = null;
                    // the provider reports its error as message 0 instead of throwing it
                    sat.AskingIfContinueToCaller += (id, msg) =>
                    {
                        // Any other message goes to the user as a question; message 0 is kept and
                        // answered with false.
                        if (id != SecurityAccessThermoProject.enuMsgId.enuMsgId_0)
                            return manager.AskIfContinue(msg);
                        error = msg;
                        return false;
                    };
                    sat.UpdateFirmware(layout, device.ServicePackFullPath, servicePackPassword, destinationFolder, true, searchName, comPort, false);
                    // The kept message is thrown once UpdateFirmware returns, turning it into a
                    // BTException with that text.
                    if (error != null)
                        throw new BTException(BTException.glcErrString, error);
                    break;
                case "AccessProvider":
                    var access = new CalraVia.Protocol.Providers.AccessProvider.AccessProvider();
                    access.Logging += (level, msg) => manager.Report(msg);
                    access.ErrorMsgToCaller += (id, value, max) => manager.Progress(value, max);
                    access.AskingIfContinueToCaller += (id, msg) => manager.AskIfContinue(msg);
                    access.UpdateFirmware(layout, device.ServicePackFullPath, servicePackPassword, destinationFolder, true, searchName, comPort, false);
                    break;
                // With no provider element only a network device can take the pack, as plain files
                // from the extracted folder; any other device fails.
                case null:
                    BTESUSingleDeviceInfo btesu = device as BTESUSingleDeviceInfo;
                    if (btesu == null)
                        throw new BTException(BTException.glcErrInvalDevConfigParam, "The service pack names no provider for this device");
                    BTESUOperations.UpdateFirmware(btesu, operation, packFolder);
                    break;
                // An unknown name fails here, and so does an empty provider element, because it
                // yields an empty string rather than null.
                default:
                    throw new BTException(BTException.glcErrInvalDevConfigParam, "Unknown firmware provider " + provider);
            }
        }

        /// <summary>
        /// Trims the node's text so that whitespace around a manifest value does not break the
        /// exact matches above; a missing node gives null.
        /// </summary>
        private static string Value(XmlDocument doc, string xpath)
        {
            XmlNode node = doc.SelectSingleNode(xpath);
            return node == null ? null : node.InnerText.Trim();
        }
    }
}
