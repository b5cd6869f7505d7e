/*
 * Each test instance makes a PtyPair and puts a Modbus device on its peer end, with register 10
 * holding 215. The port end is reachable as the COM72 symlink in the fixture's folder, which the
 * ini file's ComPort 72 names. The constructor sets the working folder and changes device once,
 * reaching the Modbus device. Dispose stops monitoring and changes device again to go back, then
 * closes the device, the line and the link. The tests read monitoring into the Modbus node tree, a
 * print to a temp file, the logging register 101, and a firmware upload that sets register 100.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using CalraVia.Core.ParametersManagement;
using CalraVia.GUIDirector.Managers;
using CalraVia.GUIDirector.Protocol.ProtocolManagers;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIMasterCommon;
using CalraVia.Protocol.ProtocolManager.Model;
using ModbusDevice;
using TestSupport;
using Xunit;

namespace CalraVia.GUIDirector.Tests
{
    /// <summary>
    /// The Modbus jobs through the director on the sample Modbus device (the second device of appParams, reached by
    /// change device), against the Modbus device stand-in on the port of the ini file ("COM72" in the working folder).
    /// </summary>
    [Collection("Director")]
    public sealed class ModbusTests : IDisposable
    {
        private readonly DirectorFixture _fixture;
        /// <summary>
        /// A new pair per test instance, so no test inherits another's line.
        /// </summary>
        private readonly PtyPair _line = new PtyPair("COM72");
        private readonly ModbusDeviceStandIn _device;
        /// <summary>
        /// This is where the ini's port name resolves, inside the folder made current below.
        /// </summary>
        private readonly string _port = Path.Combine(DirectorFixture.Here, "COM72");

        public ModbusTests(DirectorFixture fixture)
        {
            _fixture = fixture;
            _device = new ModbusDeviceStandIn(_line.PeerPath, 1);
            _device.Registers[10] = 215;
            // Removes a link left by an earlier instance before making the new one.
            File.Delete(_port);
            // WaitForExit makes sure the link exists before the device change opens the port.
            Process.Start("ln", string.Format("-s {0} {1}", _line.PortPath, _port)).WaitForExit();
            // Needed so the relative port name COM72 is found beside the test files.
            Environment.CurrentDirectory = DirectorFixture.Here;

            // Written before the device change, which reads the port for the Modbus device.
            IniFileManager.SetValue("Modbus", "ComPort", "72");
            // Changing device alternates between the two devices of appParams, so from the first
            // one this lands on Modbus, as the assertion checks.
            _fixture.Ui(() => _fixture.Director.guiMaster_ChangeDeviceRequested(this, null));
            Assert.Equal(ManagedProtocolProvider.MODBUS, AppHelper.Mdev.ManagedProtocolProvider);
        }

        public void Dispose()
        {
            // back to the first device (BTESU) for the other tests
            _fixture.Ui(() =>
            {
                // Monitoring is stopped first, so nothing polls the line while the device changes
                // and the line closes.
                _fixture.Director.guiMaster_StopMonitoringRequested(this, null);
                _fixture.Director.guiMaster_ChangeDeviceRequested(this, null);
            });
            _device.Dispose();
            _line.Dispose();
            // Removes the link pointing into the closed pty.
            File.Delete(_port);
        }

        /// <summary>
        /// Walks two levels of children under the Modbus node list and takes the temperature
        /// parameter linked to a node. Single throws if there is no such parameter or more than
        /// one.
        /// </summary>
        private static string Temperature()
        {
            return GenericUtilities.GetModbusNodeList().SelectMany(n => n.Children).SelectMany(c => c.Children)
                .Select(n => n.LinkedItem).OfType<GenericParameter>().Single(p => p.Id == "par.temperature").Value;
        }

        [Fact]
        public void Monitoring_BringsTheDeviceValuesToTheModbusNodes_UntilStopped()
        {
            _fixture.Ui(() => _fixture.Director.guiMaster_BeginMonitoringRequested(this, null));
            string first = Temperature();
            lock (_device.Registers)
                _device.Registers[10] = 230;
            // Waits at most 50 times 100 ms for the new value and stops early once it shows. The
            // assertion below decides the outcome.
            for (int i = 0; i < 50 && Temperature() != "230"; i++)
                Thread.Sleep(100);
            _fixture.Ui(() => _fixture.Director.guiMaster_StopMonitoringRequested(this, null));
            // This is changed after monitoring stops, and the 1.5 s wait gives any leftover
            // polling time to pick it up. The final assertion expects 230, proving that none did.
            _device.Registers[10] = 240;
            Thread.Sleep(1500);

            Assert.Equal("215", first);
            Assert.Equal("230", Temperature());
        }

        [Fact]
        public void PrintToFile_WritesTheDeviceValues()
        {
            _fixture.Ui(() => _fixture.Director.guiMaster_PrintToFileRequested(this, null));

            // The newest ModbusValues_ file in the temp folder by write time. Last throws when the
            // print wrote none.
            FileInfo file = new DirectoryInfo(Path.GetTempPath()).GetFiles("ModbusValues_*.txt").OrderBy(f => f.LastWriteTimeUtc).Last();
            string[] lines = File.ReadAllLines(file.FullName);
            // Deleted before the assertion so a failure does not leave it behind.
            file.Delete();
            // The raw register value 215 is printed against the 0.1 C unit, without scaling.
            Assert.Contains("Temperature (0.1 C) = 215", lines);
        }

        [Fact]
        public void Logging_IsSwitchedOnAndOffOnTheDevice()
        {
            _fixture.Ui(() => _fixture.Director.guiMaster_ActivateLoggingRequested(this, true));
            // Register 101 carries the logging switch: 1 when on, 0 when off.
            Assert.Equal(1, _device.Registers[101]);
            _fixture.Ui(() => _fixture.Director.guiMaster_ActivateLoggingRequested(this, false));
            Assert.Equal(0, _device.Registers[101]);
        }

        [Fact]
        public void FirmwareUpdate_SendsTheFirmwareFileToTheDevice()
        {
            // the updater reads the description that the start put in the modbus folder of the common application
            // data, and the firmware file the user puts there
            string firmware = Path.Combine(AppFolderManager.AppDataFolder, "modbus", "firmware.bin");
            // Overwrites any copy left there, since the updater reads this exact path.
            File.Copy(Path.Combine(DirectorFixture.Here, "modbus", "firmware.bin"), firmware, true);
            try
            {
                _fixture.Ui(() => _fixture.Director.guiMaster_UpdateFirmwareRequested(this, null));
            }
            finally
            {
                // Removed even if the update throws, so the shared application data folder is left
                // as found.
                File.Delete(firmware);
            }

            // Register 100 set to 1 and the received bytes equal to the file show the whole
            // firmware went through.
            Assert.Equal(1, _device.Registers[100]);
            Assert.Equal(File.ReadAllBytes(Path.Combine(DirectorFixture.Here, "modbus", "firmware.bin")), _device.Firmware);
        }
    }
}
