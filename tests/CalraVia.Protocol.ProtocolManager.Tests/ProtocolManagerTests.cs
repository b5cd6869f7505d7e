using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using CalraVia.Core.FileManagement;
using CalraVia.Core.Utils;
using CalraVia.Protocol.ProtocolManager.Model;
using System.Windows.Forms;
using M16CDevice;
using PIDevice;
using PelsarioDevice;
using TestSupport;
using Xunit;

namespace CalraVia.Protocol.ProtocolManager.Tests
{
    /// <summary>
    /// The operations as the director's protocol helpers launch them, against the device
    /// stand-ins: a network device (FTP on 127.0.0.1), a PI device and an M16C unit's boot loader on a serial line.
    /// </summary>
    public sealed class ProtocolManagerTests : IDisposable
    {
        private static readonly string Here = Path.GetDirectoryName(typeof(ProtocolManagerTests).Assembly.Location);
        /// <summary>
        /// A per-instance work folder, unique by GUID, under which the constructor creates the
        /// device and tmp folders.
        /// </summary>
        private readonly string _work = Path.Combine(Path.GetTempPath(), "pm-" + Guid.NewGuid().ToString("N"));
        private readonly string _deviceFolder;
        private readonly string _tmp;
        /// <summary>
        /// Set only when a test starts the FTP server, which is why Dispose checks for null.
        /// </summary>
        private FtpDevice _ftp;

        public ProtocolManagerTests()
        {
            _deviceFolder = Path.Combine(_work, "device");
            _tmp = Path.Combine(_work, "tmp");
            Directory.CreateDirectory(_deviceFolder);
            Directory.CreateDirectory(_tmp);
        }

        public void Dispose()
        {
            if (_ftp != null)
                _ftp.Dispose();
            BTUtil.SafeDeleteDirectory(_work);
        }

        private int StartNetworkDevice()
        {
            // The credential string pairs each user with its password, and NetworkDevice logs in
            // with the same pairs unless a test hands in a different upload password.
            _ftp = new FtpDevice(_deviceFolder, "upl:upl-pwd dwn:dwn-pwd fw:fw-pwd");
            return _ftp.Port;
        }

        private BTESUSingleDeviceInfo NetworkDevice(int port, string uploadPassword = "upl-pwd")
        {
            var device = new BTESUSingleDeviceInfo { IpAddress = "127.0.0.1", FtpPort = port };
            device.SetPasswords("conf-pwd", "sp-pwd", "upl", uploadPassword, "dwn", "dwn-pwd", "fw", "fw-pwd", "", "", "", "");
            return device;
        }

        /// <summary>
        /// Adds the operation to the device and wraps the device in a MultiDeviceInfo. The provider
        /// follows the device's type: BTESU for BTESUSingleDeviceInfo, PELSARIO otherwise. A new
        /// ProtocolManager then runs it on the given COM port number and returns LaunchGUI's out
        /// result. Received files and error messages are read from the operation afterwards.
        /// </summary>
        private bool Launch(SingleDeviceInfo device, ProtocolOperationInfo operation, int comPort = 41)
        {
            device.AddOperation(operation);
            var mdev = new MultiDeviceInfo { ManagedProtocolProvider = device is BTESUSingleDeviceInfo ? ManagedProtocolProvider.BTESU : ManagedProtocolProvider.PELSARIO };
            mdev.AddDevice(device);
            var manager = new ProtocolManager();
            // The default of 41 is the port that the PI firmware test links.
            manager.CurrentProtocolProvider.ComPortNum = comPort;
            bool result;
            manager.LaunchGUI(null, null, "CalraVia_Configurator", "en", "CalraVia", _tmp, mdev, UPNPSelectionMode.NOT_VISIBLE,
                _tmp, 0, "UTC", 0, false, true, out result);
            return result;
        }

        [Fact]
        public void Upload_BringsTheDeviceConfigurationIntoTheTemporaryFolder()
        {
            File.WriteAllText(Path.Combine(_deviceFolder, "conf.zip"), "configuration");
            File.WriteAllText(Path.Combine(_deviceFolder, "skin.xtz"), "extra");
            // Asking for a file with ExtraXmlInfo.Dir "skin" must bring the extra file back
            // alongside the configuration.
            var operation = new ProtocolOperationInfo(OperationType.START_UPLOAD,
                new List<BTFileInfo> { new BTFileInfo { ExtraXmlInfo = new ExtraXmlInfo { Dir = "skin" } } }, 5000)
            { CodeBaseForUploadedFiles = _tmp };

            Assert.True(Launch(NetworkDevice(StartNetworkDevice()), operation), operation.ErrorMessage);

            // The configuration is found by its file type and stored under its own name in
            // CodeBaseForUploadedFiles.
            BTFileInfo conf = operation.FileListRx.Single(f => f.FileType == BTFileInfo.BTFileType.ConfigurationType);
            Assert.Equal(Path.Combine(_tmp, "conf.zip"), conf.FullPath);
            Assert.Equal("configuration", File.ReadAllText(conf.FullPath));
            Assert.Equal("extra", File.ReadAllText(operation.FileListRx.Single(f => f.ExtraXmlInfo.Dir == "skin").FullPath));
        }

        [Fact]
        public void Download_PutsTheFilesHandedInOnTheDevice()
        {
            string conf = Path.Combine(_tmp, "conf.zip");
            File.WriteAllText(conf, "new configuration");
            var operation = new ProtocolOperationInfo(OperationType.START_DOWNLOAD) { FileListTx = new List<BTFileInfo> { new BTFileInfo(conf, "conf-pwd") } };

            Assert.True(Launch(NetworkDevice(StartNetworkDevice()), operation), operation.ErrorMessage);

            // The device folder served over FTP must now hold the text of the file handed in.
            Assert.Equal("new configuration", File.ReadAllText(Path.Combine(_deviceFolder, "conf.zip")));
        }

        [Fact]
        public void DeviceInfo_ComesBackToTheCaller()
        {
            File.WriteAllText(Path.Combine(_deviceFolder, "info.xml"),
                "<info><deviceFriendlyName>Entrance panel</deviceFriendlyName><firmwareVersion>2.1.0</firmwareVersion>" +
                "<dwnRange>1-3</dwnRange><uplRange>1-4</uplRange><updRange>2-5</updRange><protocol>2</protocol></info>");
            BTESUSingleDeviceInfo device = NetworkDevice(StartNetworkDevice());

            // The operation reads info.xml from the device and fills the device object's
            // DeviceInformations, which is why the test keeps its own reference to the device.
            Assert.True(Launch(device, new ProtocolOperationInfo(OperationType.START_GET_DEVICE_INFO)));

            Assert.Equal("Entrance panel", device.DeviceInformations.DeviceFriendlyName);
            Assert.Equal("2.1.0", device.DeviceInformations.FirmwareVersion);
            Assert.Equal("1-4", device.DeviceInformations.UplRange);
            Assert.Equal(2, device.DeviceInformations.ProtocolInt);
        }

        [Fact]
        public void WrongPassword_FailsTheOperationAndSaysSo()
        {
            File.WriteAllText(Path.Combine(_deviceFolder, "conf.zip"), "configuration");
            var operation = new ProtocolOperationInfo(OperationType.START_UPLOAD, new List<BTFileInfo>(), 5000) { CodeBaseForUploadedFiles = _tmp };

            // With the wrong upload password the login fails, LaunchGUI reports false, the error
            // message names the refused user, and no file is received.
            Assert.False(Launch(NetworkDevice(StartNetworkDevice(), "wrong"), operation));

            Assert.Contains("refused the login of upl", operation.ErrorMessage);
            Assert.Empty(operation.FileListRx);
        }

        /// <summary>A session document: the time (10:30:00, zone 1), acknowledged.</summary>
        private const string TimeSession = @"<download><session name=""Clock""><frame direction=""OUT"">1</frame><answer direction=""IN"">9</answer></session>
  <frames><frame name=""ExecuteTime""><id>1</id><ft>7D</ft><fc>66</fc><pd val=""04"">0A1E0001</pd></frame></frames>
  <answers><answer name=""ExecuteAck""><id>9</id><ft>7D</ft><fc>01</fc><pd val=""00""/></answer></answers></download>";

        /// <summary>Links the port name in the working folder (here), where the providers open it, to the program's end of the line.</summary>
        private static string LinkPort(PtyPair line)
        {
            string port = Path.Combine(Here, line.PortName);
            // Any link left from an earlier run is removed first, since ln -s fails when the name
            // already exists.
            File.Delete(port);
            Process.Start("ln", $"-s {line.PortPath} {port}").WaitForExit();
            Environment.CurrentDirectory = Here;
            return port;
        }

        /// <summary>Runs the operations, one after the other, on a PELSARIO device, as the director's PelsarioManager describes it, with the device stand-in on serial port COM42.</summary>
        private bool LaunchOnSerialDevice(Action<Device> prepare, out Device device, out PELSARIOSingleDeviceInfo pelsario, params ProtocolOperationInfo[] operations)
        {
            // The pty pair lives only for these operations and is disposed on leaving, after the
            // finally block has disposed the device and removed the link.
            using (var line = new PtyPair("COM42"))
            {
                device = new Device(line.PeerPath);
                // prepare runs before any operation, so values the device keeps are already there
                // when an upload asks for them.
                prepare(device);
                string port = LinkPort(line);
                pelsario = new PELSARIOSingleDeviceInfo { ObjectModelUSBSerial = "0110", DfuVid = "0483", DfuPid = "DF11", ServicePackPassword = "sp-pwd", ConfPwd = "conf-pwd" };
                pelsario.SetDeviceCodes(null, "0110", "panel");
                try
                {
                    // An out parameter cannot be used inside a lambda, so the device info is
                    // copied to a local first.
                    PELSARIOSingleDeviceInfo target = pelsario;
                    // All stops at the first operation that fails, so later operations are not run
                    // and false comes back.
                    return operations.All(operation => Launch(target, operation, 42));
                }
                finally
                {
                    device.Dispose();
                    File.Delete(port);
                }
            }
        }

        [Fact]
        public void PelsarioUpload_GivesTheDeviceConfigurationBackInFileListRx()
        {
            string template = Path.Combine(_work, "clock.xml");
            File.WriteAllText(template, TimeSession);
            var operation = new ProtocolOperationInfo(OperationType.START_UPLOAD, new List<BTFileInfo> { new BTFileInfo(template, null) }, 5000) { CodeBaseForUploadedFiles = _tmp };
            Device device;
            PELSARIOSingleDeviceInfo pelsario;

            // The device keeps 7, 45, 0, 2 under 0x66, the session frame's fc, with 0x04, its pd
            // val; the upload must write them back into the template's pd as "072D0002".
            Assert.True(LaunchOnSerialDevice(d => d.Keep(new byte[] { 0x66 }, new byte[] { 0x04 }, new byte[] { 7, 45, 0, 2 }), out device, out pelsario, operation), operation.ErrorMessage);

            BTFileInfo received = Assert.Single(operation.FileListRx);
            // The received file keeps the template's name and lands in the temporary folder.
            Assert.Equal(Path.Combine(_tmp, "clock.xml"), received.FullPath);
            var doc = new System.Xml.XmlDocument();
            doc.Load(received.FullPath);
            Assert.Equal("072D0002", doc.SelectSingleNode("//frames/frame[@name='ExecuteTime']/pd").InnerText);
        }

        [Fact]
        public void PelsarioDownload_PutsTheSessionsHandedInOnTheDevice()
        {
            string session = Path.Combine(_work, "clock.xml");
            File.WriteAllText(session, TimeSession);
            var operation = new ProtocolOperationInfo(OperationType.START_DOWNLOAD) { FileListTx = new List<BTFileInfo> { new BTFileInfo(session, null) } };
            Device device;
            PELSARIOSingleDeviceInfo pelsario;

            Assert.True(LaunchOnSerialDevice(d => { }, out device, out pelsario, operation), operation.ErrorMessage);

            // After the download the device holds the frame's pd bytes under function code 0x66.
            Assert.Equal(new byte[] { 0x0A, 0x1E, 0x00, 0x01 }, device.Kept(0x66));
        }

        [Fact]
        public void PelsarioDeviceInfo_ComesBackToTheCaller()
        {
            var operation = new ProtocolOperationInfo(OperationType.START_GET_DEVICE_INFO);
            Device device;
            PELSARIOSingleDeviceInfo pelsario;

            // Bytes 3, 2 and 17, kept under 0x81, come back as firmware version "3.2.17".
            Assert.True(LaunchOnSerialDevice(d => d.Keep(new byte[] { 0x81 }, new byte[] { 0x03 }, new byte[] { 3, 2, 17 }), out device, out pelsario, operation), operation.ErrorMessage);

            Assert.Equal("3.2.17", pelsario.DeviceInformations.FirmwareVersion);
        }

        [Fact]
        public void PelsarioDownloadThenUpload_GivesEachPageOfOneKindBackByItsIndex()
        {
            string texts = Path.Combine(_work, "texts.xml");
            // Both frames share function code 72 and the same val, and differ only in their pd.
            File.WriteAllText(texts, @"<download><session name=""Texts""><frame direction=""OUT"">1</frame><answer direction=""IN"">9</answer><frame direction=""OUT"">2</frame><answer direction=""IN"">9</answer></session>
  <frames><frame name=""ExecuteTextualMessageEx""><id>1</id><ft>7D</ft><fc>72</fc><pd val=""050006"">000001024F4E</pd></frame>
    <frame name=""ExecuteTextualMessageEx""><id>2</id><ft>7D</ft><fc>72</fc><pd val=""050006"">000101024F4B</pd></frame></frames>
  <answers><answer name=""ExecuteAck""><id>9</id><ft>7D</ft><fc>01</fc><pd val=""00""/></answer></answers></download>");
            var download = new ProtocolOperationInfo(OperationType.START_DOWNLOAD) { FileListTx = new List<BTFileInfo> { new BTFileInfo(texts, null) } };
            var upload = new ProtocolOperationInfo(OperationType.START_UPLOAD, new List<BTFileInfo> { new BTFileInfo(texts, null) }, 5000) { CodeBaseForUploadedFiles = _tmp };
            Device device;
            PELSARIOSingleDeviceInfo pelsario;

            // Download and upload run in that order on one device; if the launch fails, both error
            // messages are shown.
            Assert.True(LaunchOnSerialDevice(d => { }, out device, out pelsario, download, upload), download.ErrorMessage + upload.ErrorMessage);

            var doc = new System.Xml.XmlDocument();
            doc.Load(Assert.Single(upload.FileListRx).FullPath);
            // Both pd values must come back in frame order, so the second frame must not have
            // replaced the first.
            Assert.Equal(new[] { "000001024F4E", "000101024F4B" }, doc.SelectNodes("//frames/frame/pd").Cast<System.Xml.XmlNode>().Select(pd => pd.InnerText));
        }

        /// <summary>
        /// Builds one Intel HEX record as upper-case hex after a colon: byte count, big-endian
        /// 16-bit address, record type, data and checksum. For example HexRecord(0, 1, empty) gives
        /// bytes 00 00 00 01 with a sum of 1 and a checksum of 0xFF, so the result is
        /// ":00000001FF".
        /// </summary>
        private static string HexRecord(int address, int type, byte[] data)
        {
            var bytes = new List<byte> { (byte)data.Length, (byte)(address >> 8), (byte)address, (byte)type };
            bytes.AddRange(data);
            // Negating the sum and keeping the low byte makes all bytes of the record sum to zero
            // modulo 256.
            bytes.Add((byte)(-bytes.Sum(b => b) & 0xFF));
            return ":" + string.Concat(bytes.Select(b => b.ToString("X2")));
        }

        [Fact]
        public void FirmwareUpdate_RunsThePIProviderTheServicePackNamesOnTheSerialDevice()
        {
            // Sixteen bytes, 0x10 to 0x1F.
            byte[] image = Enumerable.Range(0, 16).Select(i => (byte)(0x10 + i)).ToArray();
            string pack = Path.Combine(_work, "pack");
            Directory.CreateDirectory(pack);
            // servicepack.xml names PIProvider and the INI it reads; the INI's program-memory
            // range, 0x200 to 0x23F, covers both records below.
            File.WriteAllText(Path.Combine(pack, "servicepack.xml"),
                "<device><provider>PIProvider</provider><PIProviderARTType>1</PIProviderARTType><PIProviderBrandType>1</PIProviderBrandType>" +
                "<PIProviderPICBootModeType>1</PIProviderPICBootModeType><PIProviderProtPI_OpenPortCOMBaudRate>9600</PIProviderProtPI_OpenPortCOMBaudRate>" +
                "<PIProviderCfgIniFileName>PICCFG.INI</PIProviderCfgIniFileName><PIProviderStopAfterDisconnectPIC>true</PIProviderStopAfterDisconnectPIC>" +
                "<PIProviderStopIfMsgDeviceNotReady>true</PIProviderStopIfMsgDeviceNotReady><PIProviderPICDeviceName>PIC18F452</PIProviderPICDeviceName>" +
                "<PIProviderPICDeviceCode>1</PIProviderPICDeviceCode></device>");
            File.WriteAllText(Path.Combine(pack, "PICCFG.INI"),
                "[GENERALE]\nBAUD=9600\n[PIC18FBOOT]\nCommTimeOut=2000\ndevicemode=1\nmaxretry=3\n" +
                "[PIC18F452]\npmrangelow=000200\npmrangehigh=00023F\neerangelow=F00000\neerangehigh=F000FF\n" +
                "usrrangelow=200000\nusrrangehigh=200007\ncfgrangelow=300000\ncfgrangehigh=30000D\n" +
                "bytesperaddr=1\nmaxpacketsize=64\neraseblock=64\nreadblock=1\nwriteblock=8\ndevicetype=1\n");
            // Two 16-byte data records at 0x200 and 0x218, followed by the end-of-file record.
            File.WriteAllText(Path.Combine(pack, "FIRMWARE.HEX"), HexRecord(0x200, 0, image) + "\n" + HexRecord(0x218, 0, image) + "\n" + HexRecord(0, 1, new byte[0]) + "\n");
            string servicePack = Path.Combine(_work, "servicepack.zip");
            // Zipped with the same password the device info hands over as ServicePackPassword.
            BTUtil.Zip(servicePack, "sp-pwd", pack, "*");

            using (var line = new PtyPair("COM41"))
            using (var device = new PIDeviceStandIn(line.PeerPath))
            {
                string port = LinkPort(line);
                var pelsario = new PELSARIOSingleDeviceInfo { ServicePackFullPath = servicePack, ServicePackPassword = "sp-pwd" };
                var operation = new ProtocolOperationInfo(OperationType.START_FW_UPDATE, new List<BTFileInfo>(), 5000);

                Assert.True(Launch(pelsario, operation), operation.ErrorMessage);

                // The device must have seen the boot kick and two erases, and must hold each
                // record's 16 bytes at its address.
                Assert.True(device.BootKickSeen);
                Assert.Equal(2, device.ErasedBlocks);
                Assert.Equal(image, Enumerable.Range(0x200, 16).Select(a => device.Flash[a]).ToArray());
                Assert.Equal(image, Enumerable.Range(0x218, 16).Select(a => device.Flash[a]).ToArray());
                File.Delete(port);
            }
        }

        /// <summary>
        /// Sixteen bytes, 0xA0 to 0xAF, that the M16C update tests expect to find in flash.
        /// </summary>
        private static readonly byte[] M16CFirmware = Enumerable.Range(0, 16).Select(i => (byte)(0xA0 + i)).ToArray();

        /// <summary>
        /// Updates an M16C unit through the provider named, from a service pack with one .MOT file, against the
        /// boot loader stand-in on COM43 (with the unit's ID given, else a blank one); the provider's questions are answered OK.
        /// </summary>
        private M16CDeviceStandIn UpdateM16CUnit(string provider, ProtocolOperationInfo operation, byte[] unitId = null)
        {
            string pack = Path.Combine(_work, "pack");
            Directory.CreateDirectory(pack);
            File.WriteAllText(Path.Combine(pack, "servicepack.xml"), $"<device><provider>{provider}</provider><searchName>*.mot</searchName></device>");
            // S2 record whose count covers the 3-byte address 0x0F0100, the data and the checksum,
            // hence the length plus 4.
            var record = new List<byte> { (byte)(M16CFirmware.Length + 4), 0x0F, 0x01, 0x00 };
            record.AddRange(M16CFirmware);
            // The checksum is the one's complement of the low byte of the sum of count, address
            // and data.
            record.Add((byte)~record.Sum(b => b));
            // "S804000000FB" is the termination record: count 04, address 000000, and checksum
            // ~0x04 = 0xFB.
            File.WriteAllText(Path.Combine(pack, "FIRMWARE.MOT"), "S2" + string.Concat(record.Select(b => b.ToString("X2"))) + "\nS804000000FB\n");
            string servicePack = Path.Combine(_work, "servicepack.zip");
            BTUtil.Zip(servicePack, "sp-pwd", pack, "*");

            using (var line = new PtyPair("COM43"))
            using (var device = new M16CDeviceStandIn(line.PeerPath))
            using (var questions = new Timer { Interval = 200 })
            {
                // Without a given ID the device keeps its own.
                device.Id = unitId ?? device.Id;
                string port = LinkPort(line);
                // Every 200 ms this Windows Forms timer closes each open form that has an owner,
                // with DialogResult.OK, answering the provider's questions. It ticks only while
                // the thread is pumping messages, as it is inside a modal dialog.
                questions.Tick += (sender, e) =>
                {
                    foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.Owner != null).ToList())
                    {
                        box.DialogResult = DialogResult.OK;
                        box.Close();
                    }
                };
                questions.Start();
                // LaunchGUI's result is ignored here; callers read the outcome from the operation
                // instead.
                Launch(new PELSARIOSingleDeviceInfo { ServicePackFullPath = servicePack, ServicePackPassword = "sp-pwd" }, operation, 43);
                File.Delete(port);
                return device;
            }
        }

        [Theory]
        [InlineData("SecurityAccessThermoProvider")]
        [InlineData("AccessProvider")]
        public void M16CFirmwareUpdate_WritesTheServicePackFirmwareIntoTheUnit(string provider)
        {
            var operation = new ProtocolOperationInfo(OperationType.START_FW_UPDATE, new List<BTFileInfo>(), 5000);

            M16CDeviceStandIn device = UpdateM16CUnit(provider, operation);

            Assert.True(operation.OperationCorrectlyCompleted, operation.ErrorMessage);
            // The 16 bytes land at 0xF0100, the S2 record's address, and the address 0xF01FF
            // beyond them reads 0xFF.
            Assert.Equal(M16CFirmware, Enumerable.Range(0xF0100, 16).Select(a => device.Flash[a]).ToArray());
            Assert.Equal(0xFF, device.Flash[0xF01FF]);
        }

        [Fact]
        public void SecurityAccessThermoUpdate_RefusedByTheUnit_FailsWithTheProvidersError()
        {
            var operation = new ProtocolOperationInfo(OperationType.START_FW_UPDATE, new List<BTFileInfo>(), 5000);

            // Given a seven-byte unit ID, the provider must stop at the protection check with that
            // text as its error, and nothing may be written to flash.
            M16CDeviceStandIn device = UpdateM16CUnit("SecurityAccessThermoProvider", operation, new byte[] { 1, 2, 3, 4, 5, 6, 7 });

            Assert.False(operation.OperationCorrectlyCompleted);
            Assert.Equal("Checking firmware protection", operation.ErrorMessage);
            Assert.Empty(device.Flash);
        }
    }
}
