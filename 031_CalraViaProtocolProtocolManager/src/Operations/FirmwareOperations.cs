using System.IO;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Protocol.ProtocolManager.Model;
using CalraVia.Protocol.ServicePackManager.Providers;

namespace CalraVia.Protocol.ProtocolManager.Operations
{
    /// <summary>
    /// A firmware update from a service pack. The pack's servicepack.xml names, under
    /// device/provider, the provider that writes a device on a serial line (PIProvider); a pack
    /// without one goes to a network device as files (BTESU).
    /// </summary>
    internal static class FirmwareOperations
    {
        internal const string ManifestFileName = "servicepack.xml";

        internal static void UpdateFirmware(ProtocolManager manager, SingleDeviceInfo device, ProtocolOperationInfo operation,
            string servicePackPassword, string tmpFolder, short logLevel)
        {
            if (string.IsNullOrEmpty(device.ServicePackFullPath))
                throw new BTException(BTException.glcErrInvalDevConfigParam, "No service pack given");
            string packFolder = Path.Combine(tmpFolder, "servicePack");
            ServicePackManager.ServicePackManager.GetFilePathname(ServicePackProvider.FileSystem,
                device.ServicePackFullPath, servicePackPassword, packFolder, true, null);

            string manifest = Path.Combine(packFolder, ManifestFileName);
            string provider = null;
            if (File.Exists(manifest))
            {
                var doc = new XmlDocument();
                doc.Load(manifest);
                XmlNode node = doc.SelectSingleNode("device/provider");
                provider = node == null ? null : node.InnerText.Trim();
            }

            string destinationFolder = Path.Combine(tmpFolder, "firmware");
            switch (provider)
            {
                case "PIProvider":
                    var pi = new CalraVia.Protocol.Providers.PIProvider.PIProvider();
                    pi.Logging += (level, msg) => manager.Report(msg);
                    pi.ErrorMsgToCaller += (id, value, max) => manager.Progress(value, max);
                    pi.AskingIfContinueToCaller += (id, msg) => manager.AskIfContinue(msg);
                    pi.UpdateFirmware(ServicePackProvider.FileSystem, device.ServicePackFullPath, servicePackPassword,
                        destinationFolder, true, manifest, logLevel, manager.CurrentProtocolProvider.ComPortNum, false);
                    break;
                case null:
                    BTESUSingleDeviceInfo btesu = device as BTESUSingleDeviceInfo;
                    if (btesu == null)
                        throw new BTException(BTException.glcErrInvalDevConfigParam, "The service pack names no provider for this device");
                    BTESUOperations.UpdateFirmware(btesu, operation, packFolder);
                    break;
                default:
                    throw new BTException(BTException.glcErrInvalDevConfigParam, "Unknown firmware provider " + provider);
            }
        }
    }
}
