/*
 * Runs ProtocolManager's Modbus background operations against a ModbusDeviceStandIn at address 1
 * on the peer end of a PtyPair, and reads back the register values it was given. The constructor
 * links the pty to a file named COM71 in the assembly folder and makes that folder current, so
 * port number 71 opens it. Dispose stops monitoring first, then closes the device and the line and
 * removes the link. Each operation is started with LaunchInBackground and an operation type, and
 * any data goes in and out through a ref object.
 */
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using AFDIM;
using Calravia.ModBusLibrary;
using CalraVia.Core.ParametersManagement;
using CalraVia.Protocol.ProtocolManager.Model.Tests;
using ModbusDevice;
using TestSupport;
using Xunit;
using PM = CalraVia.Protocol.ProtocolManager;
using TestList = CalraVia.Protocol.ProtocolManager.Model.Tests.Tests;

namespace CalraVia.Protocol.ProtocolManager.Modbus.Tests
{
    /// <summary>
    /// The Modbus jobs with the calls the director's ModbusManager makes, against the Modbus device
    /// stand-in on a serial line ("COM71" in the working folder) and the sample device description.
    /// </summary>
    public sealed class ModbusTests : IDisposable
    {
        /// <summary>
        /// Folder of the test assembly, which holds the device description and the firmware file
        /// and receives the port link.
        /// </summary>
        private static readonly string Here = Path.GetDirectoryName(typeof(ModbusTests).Assembly.Location);
        private static readonly string Description = Path.Combine(Here, "modbus", "DeviceDescription.xml");
        private readonly PtyPair _line;
        private readonly ModbusDeviceStandIn _device;
        private readonly PM.ProtocolManager _manager;

        public ModbusTests()
        {
            _line = new PtyPair("COM71");
            _device = new ModbusDeviceStandIn(_line.PeerPath, 1);
            // Register 0 holds 0x0100, which the parameter tree shows as firmware version 256.
            _device.Registers[0] = 0x0100;
            _device.Registers[10] = 215;
            _device.Registers[12] = 12000;
            string port = Path.Combine(Here, "COM71");
            File.Delete(port);
            // A symbolic link from COM71 in the assembly folder to the program's end of the pty,
            // made with ln and waited for so that it exists before any port is opened.
            Process.Start("ln", $"-s {_line.PortPath} {port}").WaitForExit();
            Environment.CurrentDirectory = Here;

            // as the director sets up the protocol manager of a Modbus device from appParams
            _manager = new PM.ProtocolManager();
            _manager.CurrentProtocolProvider.ComPortNum = 71;
            _manager.CurrentProtocolProvider.DeviceAddress = 1;
            _manager.CurrentProtocolProvider.DeviceDescriptionFile = Description;
        }

        public void Dispose()
        {
            // Monitoring is stopped before the device and the line are disposed beneath it.
            _manager.LaunchInBackground(PM.BackgroundOperationType.ModbusHandlerStopMonitoring);
            _device.Dispose();
            _line.Dispose();
            File.Delete(Path.Combine(Here, "COM71"));
        }

        private static string Value(ParametersTree pars, string id)
        {
            // Looks among the grandchildren of the tree's first node for the parameter with the
            // given id and returns its value as text; Single throws if the id is missing or
            // appears twice.
            return pars.NodesTreeWithCategoriesAndParameters[0].Children.SelectMany(c => c.Children)
                .Select(n => n.LinkedItem).OfType<GenericParameter>().Single(p => p.Id == id).Value;
        }

        [Fact]
        public void Monitoring_BringsTheDeviceValuesToParametersUpdated_UntilStopped()
        {
            var updates = new BlockingCollection<ParametersTree>();
            // Each ParametersUpdated call adds its tree to a blocking collection, so the test can
            // wait for updates one by one.
            _manager.ParametersUpdated += updates.Add;

            _manager.LaunchInBackground(PM.BackgroundOperationType.ModbusHandlerStartMonitoring);
            ParametersTree first = updates.Take();
            lock (_device.Registers)
                _device.Registers[10] = 230;
            ParametersTree second;
            // Waits at most 5 seconds for the next update, which must carry the new temperature,
            // 230.
            Assert.True(updates.TryTake(out second, 5000));
            _manager.LaunchInBackground(PM.BackgroundOperationType.ModbusHandlerStopMonitoring);
            int afterStop = updates.Count;
            // After the stop, 1.5 seconds with no new update shows that polling has ended.
            Thread.Sleep(1500);

            Assert.Equal("215", Value(first, "par.temperature"));
            Assert.Equal("256", Value(first, "par.firmwareVersion"));
            Assert.Equal("230", Value(second, "par.temperature"));
            Assert.Equal(afterStop, updates.Count);
        }

        [Fact]
        public void PrintToFile_WritesTheCurrentValuesToTheFileItNames()
        {
            object fn = null;
            // fn goes in null and comes back holding the path of the file that was written.
            _manager.LaunchInBackground(PM.BackgroundOperationType.ModbusHandlerPrintToFile, ref fn);

            string[] lines = File.ReadAllLines((string)fn);
            File.Delete((string)fn);
            Assert.Contains("Temperature (0.1 C) = 215", lines);
            Assert.Contains("Supply voltage (mV) = 12000", lines);
        }

        [Fact]
        public void ModbusTest_RunsOnTheDeviceWithItsParameters_AndReportsOkOrKo()
        {
            TestList tests = TestList.Load(Description);
            Test display = tests.Single(t => t.Name == "Display");
            // Display runs with its first parameter set to "Checks", and register 210 must read 1
            // afterwards.
            display.ParameterList[0].SetValue("Checks");
            // The device is given 1 as a failing test; Display must still come back Ok, and
            // Outputs must come back Ko.
            _device.FailingTests.Add(1);

            object arg = display;
            // The test object goes in by ref and comes back as a ModbusTest whose TestResult holds
            // the outcome.
            _manager.LaunchInBackground(PM.BackgroundOperationType.OP_LAUNCH_MODBUS_TEST, ref arg);
            Assert.Equal(Library.enErrorSendTest.Ok, ((ModbusTest)arg).TestResult);
            Assert.Equal(1, _device.Registers[210]);

            arg = tests.Single(t => t.Name == "Outputs");
            _manager.LaunchInBackground(PM.BackgroundOperationType.OP_LAUNCH_MODBUS_TEST, ref arg);
            Assert.Equal(Library.enErrorSendTest.Ko, ((ModbusTest)arg).TestResult);
        }

        [Fact]
        public void LoggingAndStandby_ReachTheDevice()
        {
            object obj = true;
            _manager.LaunchInBackground(PM.BackgroundOperationType.ModbusHandlerLog, ref obj);
            // Register 101 follows the logging flag, 1 for true and 0 for false, and register 100
            // reads 1 once standby has been sent.
            Assert.Equal(1, _device.Registers[101]);
            obj = false;
            _manager.LaunchInBackground(PM.BackgroundOperationType.ModbusHandlerLog, ref obj);
            Assert.Equal(0, _device.Registers[101]);

            _manager.LaunchInBackground(PM.BackgroundOperationType.ModbusHandlerStandbyMode);
            Assert.Equal(1, _device.Registers[100]);
        }

        [Fact]
        public void FirmwareUpdate_SendsTheFileToTheDevice()
        {
            string appData = Path.Combine(Path.GetTempPath(), "modbus-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(appData, "modbus"));
            // The firmware is copied into a fresh folder's modbus subfolder, and UPDFRW is given
            // that folder as both of its data paths; the device must end up holding the same
            // bytes.
            File.Copy(Path.Combine(Here, "modbus", "firmware.bin"), Path.Combine(appData, "modbus", "firmware.bin"));
            try
            {
                // ModbusManager.UpdateFirmware: CloseSession, then UPDFRW on the protocol manager's port
                _manager.LaunchInBackground(PM.BackgroundOperationType.ModbusHandlerStandbyMode);
                UPDFRW upd = new UPDFRW();
                string ret = string.Empty;
                upd.Init(Description, ref ret);
                // Init reports success by writing "TRUE" into ret.
                Assert.Equal("TRUE", ret);
                upd.Logging = true;
                upd.UICulture = "en";
                upd.BaudRate = UPDFRW.enBaudRate.B38400;
                upd.ProtocolMode = UPDFRW.enProtocolMode.RS485;
                upd.Brand = UPDFRW.enBrand.CalraVia;
                upd.PathCommonApplicationData = appData;
                upd.PathMyDocument = appData;
                // The update uses the same port number the protocol manager was given, so it
                // reaches the same linked line.
                upd.CommPort = _manager.CurrentProtocolProvider.ComPortNum;

                upd.RunAction();

                Assert.Equal(File.ReadAllBytes(Path.Combine(appData, "modbus", "firmware.bin")), _device.Firmware);
            }
            finally
            {
                Directory.Delete(appData, true);
            }
        }

        [Fact]
        public void DeviceAddressThatDoesNotAnswer_StopsTheStartOfMonitoring()
        {
            // No device answers at address 9, so starting monitoring throws a TimeoutException out
            // of LaunchInBackground and no update is raised.
            _manager.CurrentProtocolProvider.DeviceAddress = 9;
            int updates = 0;
            _manager.ParametersUpdated += pars => updates++;

            var ex = Assert.Throws<TimeoutException>(() => _manager.LaunchInBackground(PM.BackgroundOperationType.ModbusHandlerStartMonitoring));

            Assert.Contains("address 9 does not answer", ex.Message);
            Assert.Equal(0, updates);
        }
    }
}
