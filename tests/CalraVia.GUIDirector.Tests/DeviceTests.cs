using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using CalraVia.Core.Utils;
using CalraVia.GUIDirector.Managers;
using CalraVia.Protocol.ProtocolManager.Model;
using TestSupport;
using Xunit;

namespace CalraVia.GUIDirector.Tests
{
    /// <summary>
    /// Upload and download of the sample device (BTESU) through the director, against the device stand-in
    /// (stubs/BTESUDevice: its FTP server on this machine).
    /// </summary>
    [Collection("Director")]
    public sealed class DeviceTests : IDisposable
    {
        private readonly DirectorFixture _fixture;
        /// <summary>
        /// xUnit creates one instance per test, so each test gets its own unique work folder.
        /// </summary>
        private readonly string _work = Path.Combine(Path.GetTempPath(), "device-" + Guid.NewGuid().ToString("N"));
        private readonly string _deviceFolder;
        /// <summary>
        /// Null until StartDevice runs; Dispose checks for that.
        /// </summary>
        private FtpDevice _device;

        public DeviceTests(DirectorFixture fixture)
        {
            _fixture = fixture;
            _deviceFolder = Path.Combine(_work, "device");
            Directory.CreateDirectory(_deviceFolder);
        }

        public void Dispose()
        {
            if (_device != null)
                _device.Dispose();
            // Removes the whole work folder, including the server root and any unzipped copies.
            BTUtil.SafeDeleteDirectory(_work);
        }

        /// <summary>Starts the device stand-in on a free port with the users given (else those of appParams.xml); the device the director works with answers there.</summary>
        private void StartDevice(string users = "upl:upl-pwd dwn:dwn-pwd fw:fw-pwd")
        {
            // Users are space-separated name:password pairs; the default provides upl, dwn and fw
            // accounts.
            _device = new FtpDevice(_deviceFolder, users);

            // The cast requires the first device info to be of this type. Changing its address and
            // port makes the director connect to the local server.
            BTESUSingleDeviceInfo device = (BTESUSingleDeviceInfo)AppHelper.Mdev.DeviceInfos.First();
            device.IpAddress = "127.0.0.1";
            device.FtpPort = _device.Port;
        }

        /// <summary>
        /// Unzips with the password "calravia", the same one the upload test zips with, then loads
        /// conf.xml from the target folder.
        /// </summary>
        private static XmlDocument Conf(string confZip, string folder)
        {
            BTUtil.Unzip(confZip, "calravia", folder, string.Empty, false);
            XmlDocument conf = new XmlDocument();
            conf.Load(Path.Combine(folder, "conf.xml"));
            return conf;
        }

        [Fact]
        public void UploadThenDownload_ConvertsTheDeviceConfigurationBothWays()
        {
            // the device holds its configuration (conf.zip with conf.xml) and its skin extra
            XmlDocument deviceConf = new XmlDocument();
            deviceConf.Load(Path.Combine(DirectorFixture.Here, "devices", "MH200N", "conf.xml"));
            // Distinct values let each be traced: name becomes projectName and ko1 becomes
            // ko1/sysaddress in the project.
            deviceConf.SelectSingleNode("conf/name").InnerText = "Flat 4";
            deviceConf.SelectSingleNode("conf/ko1").InnerText = "42";
            string confFolder = Path.Combine(_work, "conf");
            Directory.CreateDirectory(confFolder);
            deviceConf.Save(Path.Combine(confFolder, "conf.xml"));
            BTUtil.Zip(Path.Combine(_deviceFolder, "conf.zip"), "calravia", confFolder, "conf.xml");
            // This file is deleted before the download and expected back afterwards, so the
            // download must send it again.
            File.WriteAllText(Path.Combine(_deviceFolder, "skin.xtz"), "skin of the device");
            StartDevice();

            _fixture.Ui(() => _fixture.Director.guiMaster_UploadRequested(this, null));

            // On failure, the message shows the first operation's error.
            Assert.True(_fixture.Director.LastDeviceInfo.Operations.All(o => o.OperationCorrectlyCompleted), _fixture.Director.LastDeviceInfo.Operations[0].ErrorMessage);
            XmlDocument project = _fixture.Director.CurrentDevice.GetProjectXml();
            Assert.Equal("Flat 4", project.SelectSingleNode("configuratore/setup/projectName").InnerText);
            Assert.Equal("42", project.SelectSingleNode("configuratore/setup/keyobjects/ko1/sysaddress").InnerText);
            // A project that came from an upload is not yet saved.
            Assert.False(_fixture.Director.CurrentDevice.IsSaved());

            // the project changed, then sent back
            File.Delete(Path.Combine(_deviceFolder, "conf.zip"));
            File.Delete(Path.Combine(_deviceFolder, "skin.xtz"));
            _fixture.Ui(() =>
            {
                // Renaming and downloading in one Ui call keeps both steps on the director's
                // thread, in order.
                _fixture.Director.CurrentDevice.SetProjectName("Flat 5");
                _fixture.Director.guiMaster_DownloadRequested(this, null);
            });

            // On failure, the message lists the files the server holds.
            Assert.True(File.Exists(Path.Combine(_deviceFolder, "conf.zip")), string.Join(", ", Directory.GetFiles(_deviceFolder)));
            XmlDocument received = Conf(Path.Combine(_deviceFolder, "conf.zip"), Path.Combine(_work, "received"));
            Assert.Equal("Flat 5", received.SelectSingleNode("conf/name").InnerText);
            // The new name arrives while ko1 stays 42, so the configuration was converted in both
            // directions.
            Assert.Equal("42", received.SelectSingleNode("conf/ko1").InnerText);
            Assert.Equal("skin of the device", File.ReadAllText(Path.Combine(_deviceFolder, "skin.xtz")));
        }

        [Fact]
        public void DeviceInformation_ComesFromTheDevice()
        {
            // The server serves this file, and the director reads the fields asserted below from
            // it.
            File.WriteAllText(Path.Combine(_deviceFolder, "info.xml"),
                "<info><deviceFriendlyName>MH200N hall</deviceFriendlyName><firmwareVersion>1.0.0</firmwareVersion>" +
                "<dwnRange>1-9</dwnRange><uplRange>1-9</uplRange><updRange>1-9</updRange><protocol>1</protocol></info>");
            StartDevice();

            _fixture.Ui(() => _fixture.Director.guiMaster_DeviceInfoRequested(this, null));

            DeviceInformations info = _fixture.Director.LastDeviceInfo.DeviceInformations;
            Assert.Equal("MH200N hall", info.DeviceFriendlyName);
            Assert.Equal("1.0.0", info.FirmwareVersion);
            Assert.Equal("1-9", info.UplRange);
        }
    
        [Fact]
        public void FirmwareUpdate_SendsTheServicePackFilesToTheDevice()
        {
            string pack = Path.Combine(_work, "pack");
            Directory.CreateDirectory(pack);
            File.WriteAllText(Path.Combine(pack, "firmware.bin"), "firmware 1.0.1");
            string servicePack = Path.Combine(_work, "MH200N_1.0.1.zip");
            // The service pack is zipped with its own password from the pack folder.
            BTUtil.Zip(servicePack, "sp-pwd", pack, "*.*");
            StartDevice();

            // no plant device with a service pack: the user picks it
            _fixture.Ui(() =>
            {
                // Armed before the command, on the director's thread, so the timer can answer the
                // file dialog with the pack's path.
                _fixture.AnswerFileDialogs(servicePack);
                _fixture.Director.guiMaster_UpdateFirmwareRequested(this, null);
            });

            Assert.True(_fixture.Director.LastDeviceInfo.Operations.All(o => o.OperationCorrectlyCompleted), _fixture.Director.LastDeviceInfo.Operations[0].ErrorMessage);
            // firmware.bin in the server root carries the content placed in the pack, so it was
            // extracted and sent.
            Assert.Equal("firmware 1.0.1", File.ReadAllText(Path.Combine(_deviceFolder, "firmware.bin")));
        }

        [Fact]
        public void FailedOperation_ShowsItsErrorToTheUser()
        {
            // Only upl exists, with a password other than the default, so the director's login
            // fails.
            StartDevice("upl:other-pwd");
            List<string> message = null;

            _fixture.Ui(() =>
            {
                // The list fills when the message box is closed, so it is read after Ui returns.
                message = _fixture.AnswerNextMessage(DialogResult.OK);
                _fixture.Director.guiMaster_UploadRequested(this, null);
            });

            // Passes if any collected text, title or field, contains the phrase.
            Assert.Contains(message, t => t.Contains("refused the login of upl"));
        }
    }
}
