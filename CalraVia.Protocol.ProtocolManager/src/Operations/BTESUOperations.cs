/*
 * Runs upload, download, firmware update and device-information reads against a network device's
 * FTP server with FluentFTP. Every operation goes through Connect, which opens a passive-mode
 * session with the operation's Timeout and the user and password the device holds for that kind of
 * operation; the caller's using block then closes it. Uploads and information reads pull files
 * from the device, and download and firmware update push local files through Send, each under its
 * bare file name.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.FileManagement;
using CalraVia.Protocol.ProtocolManager.Model;
using CalraVia.Protocol.ProtocolManager.Parameters;
using FluentFTP;

namespace CalraVia.Protocol.ProtocolManager.Operations
{
    /// <summary>
    /// The operations on a device reached over the network: its FTP server holds the
    /// configuration (conf.zip), the extras (&lt;dir&gt;.xtz) and its own description (info.xml),
    /// and takes configurations and firmware files. Each operation logs in with its own user.
    /// </summary>
    internal static class BTESUOperations
    {
        internal const string DeviceInfoFileName = "info.xml";

        /// <summary>
        /// Applies the timeout in milliseconds to both the connection and each read. On any failure
        /// the client is disposed before the error is rethrown as a BTException, so callers get
        /// either a connected client or an exception, and a refused login is told apart from an
        /// unreachable device in the message.
        /// </summary>
        private static FtpClient Connect(BTESUSingleDeviceInfo device, string user, string password, int timeout)
        {
            var client = new FtpClient(device.IpAddress, user, password, device.FtpPort);
            client.Config.ConnectTimeout = timeout;
            client.Config.ReadTimeout = timeout;
            client.Config.DataConnectionType = FtpDataConnectionType.PASV;
            try
            {
                client.Connect();
            }
            catch (FluentFTP.Exceptions.FtpAuthenticationException ex)
            {
                client.Dispose();
                throw new BTException(BTException.glcErrInvalDevConfigParam, "The device refused the login of " + user + ": " + ex.Message);
            }
            catch (System.Exception ex)
            {
                client.Dispose();
                throw new BTException(BTException.glcErrInvalDevConfigParam, "The device at " + device.IpAddress + " does not answer: " + ex.Message);
            }
            return client;
        }

        /// <summary>Fetches conf.zip and the extras asked for into the upload folder (FileListRx).</summary>
        internal static void Upload(BTESUSingleDeviceInfo device, ProtocolOperationInfo operation, string tmpFolder)
        {
            // Received files go to CodeBaseForUploadedFiles when it is given, else to the
            // temporary folder; the folder is created if it does not exist.
            string folder = string.IsNullOrEmpty(operation.CodeBaseForUploadedFiles) ? tmpFolder : operation.CodeBaseForUploadedFiles;
            Directory.CreateDirectory(folder);
            // The configuration is always requested first. Each extra handed in adds <Dir>.xtz
            // unless an Rx rule for the same Dir says Ignore; for example, extras with Dir a and b
            // plus an Ignore rule for b request the configuration and a.xtz.
            var wanted = new List<string> { BTFileInfo.ConfigurationFileName };
            foreach (BTFileInfo file in operation.FileListTx.Where(f => f.ExtraXmlInfo != null))
            {
                bool ignored = operation.XtrFilesRulesRx.Any(r => r.Dir == file.ExtraXmlInfo.Dir && r.RxAction == ExtraFileRule.RxActionVal.Ignore);
                if (!ignored)
                    wanted.Add(file.ExtraXmlInfo.Dir + ".xtz");
            }

            using (FtpClient client = Connect(device, device.FtpUserUploadCfg, device.FtpPwdUploadCfg, operation.Timeout))
            {
                foreach (string name in wanted)
                {
                    // A missing configuration fails the upload, while a missing extra is skipped
                    // without error.
                    if (!client.FileExists(name))
                    {
                        if (name == BTFileInfo.ConfigurationFileName)
                            throw new BTException(BTException.glcErrInvalDevConfigParam, "The device holds no configuration");
                        continue;
                    }
                    string local = Path.Combine(folder, name);
                    if (client.DownloadFile(local, name) != FtpStatus.Success)
                        throw new BTException(BTException.glcErrInvalDevConfigParam, "Cannot receive " + name);
                    // The configuration is tagged with the device's ConfPwd and extras with its
                    // ExtraPassword, and the file's extra-file info is built before it is listed
                    // in FileListRx.
                    var received = new BTFileInfo(local, name == BTFileInfo.ConfigurationFileName ? device.ConfPwd : device.ExtraPassword);
                    received.CreateExtraXMLFileInfo();
                    operation.FileListRx.Add(received);
                }
            }
        }

        /// <summary>Sends the files handed in (FileListTx) to the device.</summary>
        internal static void Download(BTESUSingleDeviceInfo device, ProtocolOperationInfo operation)
        {
            using (FtpClient client = Connect(device, device.FtpUserDownloadCfg, device.FtpPwdDownloadCfg, operation.Timeout))
            {
                Send(client, operation.FileListTx.Select(f => f.FullPath));
            }
        }

        /// <summary>Sends the firmware files of an extracted service pack and the extras handed in.</summary>
        internal static void UpdateFirmware(BTESUSingleDeviceInfo device, ProtocolOperationInfo operation, string servicePackFolder)
        {
            using (FtpClient client = Connect(device, device.FtpUserUpdateFw, device.FtpPwdUpdateFw, operation.Timeout))
            {
                // Files at the top level of the extracted pack folder are sent first, then the
                // extras handed in.
                Send(client, Directory.GetFiles(servicePackFolder).Concat(operation.FileListTx.Select(f => f.FullPath)));
            }
        }

        /// <summary>Reads the device's description (info.xml).</summary>
        internal static DeviceInformations GetDeviceInfo(BTESUSingleDeviceInfo device, ProtocolOperationInfo operation)
        {
            byte[] bytes;
            using (FtpClient client = Connect(device, device.FtpUserUploadCfg, device.FtpPwdUploadCfg, operation.Timeout))
            {
                // Reads info.xml into memory rather than to disk, and the connection closes before
                // the XML is parsed.
                if (!client.DownloadBytes(out bytes, DeviceInfoFileName))
                    throw new BTException(BTException.glcErrInvalDevConfigParam, "The device gives no information");
            }
            var doc = new XmlDocument();
            using (var stream = new MemoryStream(bytes))
                doc.Load(stream);
            XmlNode root = doc.DocumentElement;
            int protocol;
            // A missing or non-numeric protocol element leaves ProtocolInt at 0; other missing
            // elements give null.
            int.TryParse(Text(root, "protocol"), out protocol);
            return new DeviceInformations
            {
                DeviceFriendlyName = Text(root, "deviceFriendlyName"),
                FirmwareVersion = Text(root, "firmwareVersion"),
                DwnRange = Text(root, "dwnRange"),
                UplRange = Text(root, "uplRange"),
                UpdRange = Text(root, "updRange"),
                ProtocolInt = protocol
            };
        }

        /// <summary>
        /// Looks only at direct children of the root element.
        /// </summary>
        private static string Text(XmlNode root, string name)
        {
            XmlNode node = root.SelectSingleNode(name);
            return node == null ? null : node.InnerText;
        }

        /// <summary>
        /// Sends to the server's current directory under the bare file name and stops at the first
        /// failure, so files sent before it stay on the device.
        /// </summary>
        private static void Send(FtpClient client, IEnumerable<string> files)
        {
            foreach (string file in files)
            {
                if (client.UploadFile(file, Path.GetFileName(file)) != FtpStatus.Success)
                    throw new BTException(BTException.glcErrInvalDevConfigParam, "Cannot send " + Path.GetFileName(file));
            }
        }
    }
}
