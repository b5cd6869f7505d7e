/*
 * Drives one Modbus device through the Library object that the Modbus property opens lazily,
 * together with the XML device description that maps names to register numbers. LaunchInBackground
 * picks the operation: it writes command registers, reads all parameters into a tree, writes them
 * to a file, or runs a test and polls its result. Monitoring does a first reading on the caller's
 * thread, then a background thread rereads at the described period until the volatile flag is
 * cleared. Standby stops monitoring and drops the Library, so the next operation reopens the port
 * and reloads the description.
 */
using System;
using System.Globalization;
using System.IO;
using System.Text;
using System.Threading;
using System.Xml;
using Calravia.ModBusLibrary;
using CalraVia.Core.ParametersManagement;
using CalraVia.Protocol.ProtocolManager.Model.Tests;
using CalraVia.Protocol.ProtocolManager.Providers;

namespace CalraVia.Protocol.ProtocolManager
{
    /// <summary>
    /// The Modbus handler: operations on the Modbus device of CurrentProtocolProvider (port
    /// "COM&lt;ComPortNum&gt;", DeviceAddress, BaudRate), as its DeviceDescriptionFile describes it,
    /// run on the caller's thread without a dialog; monitoring reads the parameters on a thread of
    /// its own and raises ParametersUpdated after each reading.
    /// </summary>
    public partial class ProtocolManager
    {
        #region Constants

        /// <summary>
        /// Passed to the Library constructor as its timeout, together with the port name and baud
        /// rate.
        /// </summary>
        private const int ModbusTimeout = 1000;
        /// <summary>
        /// Values of the device's test result register: TestRunning keeps RunTest polling,
        /// TestPassed maps to Ok, and any other value maps to Ko.
        /// </summary>
        private const ushort TestRunning = 1;
        private const ushort TestPassed = 2;

        #endregion

        #region Fields

        /// <summary>
        /// Created on first use by the Modbus property; set back to null on standby so the next use
        /// opens a new one.
        /// </summary>
        private Library _modbus;
        /// <summary>
        /// Loaded only in the Modbus getter, so any code that reads it must touch Modbus first
        /// (WriteCommand, ReadParameters and RunTest do).
        /// </summary>
        private XmlDocument _deviceDescription;
        private Thread _monitoringThread;
        /// <summary>
        /// Volatile so the monitoring thread's loop sees the false that StopModbusMonitoring writes
        /// from another thread.
        /// </summary>
        private volatile bool _monitoring;

        #endregion

        #region LaunchInBackground

        /// <summary>
        /// For operations with no input; any output put in arg is discarded.
        /// </summary>
        public void LaunchInBackground(BackgroundOperationType operationType)
        {
            object arg = null;
            LaunchInBackground(operationType, ref arg, null);
        }

        /// <summary>
        /// Passes no parameter; arg carries the input or receives the output.
        /// </summary>
        public void LaunchInBackground(BackgroundOperationType operationType, ref object arg)
        {
            LaunchInBackground(operationType, ref arg, null);
        }

        /// <param name="arg">ModbusHandlerLog: in, whether to log (bool); ModbusHandlerPrintToFile: out,
        /// the file written; ModbusHandlerGetDataForControl: out, the values by parameter id (Hashtable);
        /// OP_LAUNCH_MODBUS_TEST: in, the ModbusTest to run, out, the same test with its TestResult</param>
        /// <param name="parameter">ModbusHandlerGetDataForControl: what the control asks for (all values are given)</param>
        public void LaunchInBackground(BackgroundOperationType operationType, ref object arg, object parameter)
        {
            // Each case runs on the caller's thread; an operation type not listed here does
            // nothing.
            switch (operationType)
            {
                case BackgroundOperationType.ModbusHandlerStandbyMode:
                    // Monitoring stops before standby so that the thread is not reading while the
                    // Library is disposed.
                    StopModbusMonitoring();
                    WriteCommand("standbyRegister", 1);
                    // With _modbus null, the next operation opens a new Library and reloads the
                    // device description.
                    _modbus.Dispose();
                    _modbus = null;
                    break;
                case BackgroundOperationType.ModbusHandlerLog:
                    // The bool in arg becomes 1 or 0 in the logRegister command register.
                    WriteCommand("logRegister", (bool)arg ? (ushort)1 : (ushort)0);
                    break;
                case BackgroundOperationType.ModbusHandlerStartMonitoring:
                    StartModbusMonitoring();
                    break;
                case BackgroundOperationType.ModbusHandlerStopMonitoring:
                    StopModbusMonitoring();
                    break;
                case BackgroundOperationType.ModbusHandlerPrintToFile:
                    // arg receives the path of the text file written.
                    arg = PrintParameters(ReadParameters());
                    break;
                case BackgroundOperationType.ModbusHandlerGetDataForControl:
                    arg = ReadParameters().GetValues();
                    break;
                case BackgroundOperationType.OP_LAUNCH_MODBUS_TEST:
                    arg = RunTest((ModbusTest)arg);
                    break;
            }
        }

        #endregion

        #region Private methods

        private Library Modbus
        {
            get
            {
                // First use, or first use after standby: the description is loaded before the port
                // opens; ComPortNum 3 gives port "COM3".
                if (_modbus == null)
                {
                    _deviceDescription = new XmlDocument();
                    _deviceDescription.Load(CurrentProtocolProvider.DeviceDescriptionFile);
                    _modbus = new Library("COM" + CurrentProtocolProvider.ComPortNum, CurrentProtocolProvider.BaudRate, ModbusTimeout);
                }
                return _modbus;
            }
        }

        private byte Address
        {
            // DeviceAddress (default 1) is cast to the byte Modbus uses as the device address.
            get { return (byte)CurrentProtocolProvider.DeviceAddress; }
        }

        private ushort Register(string xpath, string attribute)
        {
            // Takes the first element matching xpath and parses the named attribute with the
            // invariant culture; for example standbyRegister="40" gives register 40.
            XmlElement element = (XmlElement)_deviceDescription.SelectSingleNode(xpath);
            return ushort.Parse(element.GetAttribute(attribute), CultureInfo.InvariantCulture);
        }

        private void WriteCommand(string register, ushort value)
        {
            // Reading Modbus before Register makes sure _deviceDescription is loaded.
            Library modbus = Modbus;
            modbus.WriteSingleRegister(Address, Register("deviceDescription/commands", register), value);
        }

        /// <summary>
        /// Reads every parameter of the device description (one request per category) into a tree:
        /// the device, its categories, their parameters.
        /// </summary>
        private ParametersTree ReadParameters()
        {
            Library modbus = Modbus;
            XmlElement xnDevice = _deviceDescription.DocumentElement;
            // Tree shape: a root for the document element, one child per category, one grandchild
            // per parameter, all checked.
            GenericTreeItem root = new GenericTreeItem { Desc = xnDevice.GetAttribute("name"), IsChecked = true, LinkedItem = new GenericItem { Id = xnDevice.GetAttribute("id") } };
            foreach (XmlElement xnCategory in xnDevice.SelectNodes("category"))
            {
                GenericTreeItem category = new GenericTreeItem { Desc = xnCategory.GetAttribute("desc"), IsChecked = true, LinkedItem = new GenericItem { Id = xnCategory.GetAttribute("id") } };
                XmlNodeList xnParameters = xnCategory.SelectNodes("parameter");
                // Finds the span of the category's registers so one read covers all of them;
                // registers 10, 12 and 15 give first 10 and count 6, and register 12 then reads
                // values[2].
                int first = int.MaxValue;
                int last = -1;
                foreach (XmlElement xnParameter in xnParameters)
                {
                    int register = int.Parse(xnParameter.GetAttribute("register"), CultureInfo.InvariantCulture);
                    first = Math.Min(first, register);
                    last = Math.Max(last, register);
                }
                ushort[] values = modbus.ReadHoldingRegisters(Address, (ushort)first, (ushort)(last - first + 1));
                foreach (XmlElement xnParameter in xnParameters)
                {
                    int register = int.Parse(xnParameter.GetAttribute("register"), CultureInfo.InvariantCulture);
                    // Each value is stored as the decimal text of the raw register.
                    GenericParameter item = new GenericParameter { Id = xnParameter.GetAttribute("id"), Value = values[register - first].ToString(CultureInfo.InvariantCulture) };
                    category.Children.Add(new GenericTreeItem { Desc = xnParameter.GetAttribute("desc"), IsChecked = true, LinkedItem = item });
                }
                root.Children.Add(category);
            }
            ParametersTree tree = new ParametersTree();
            tree.NodesTreeWithCategoriesAndParameters.Add(root);
            return tree;
        }

        /// <summary>
        /// Reads the parameters once (a device that does not answer stops the start here), raises
        /// ParametersUpdated, and goes on reading every monitoringPeriod milliseconds until stopped.
        /// </summary>
        private void StartModbusMonitoring()
        {
            // Stopping first keeps at most one monitoring thread running.
            StopModbusMonitoring();
            // The first reading happens on the caller's thread, so a device that does not answer
            // throws here before any thread starts.
            ParametersTree first = ReadParameters();
            // The period, in milliseconds, is given to Thread.Sleep between readings.
            int period = int.Parse(_deviceDescription.DocumentElement.GetAttribute("monitoringPeriod"), CultureInfo.InvariantCulture);
            _monitoring = true;
            // The first update comes on the caller's thread and later ones on the monitoring
            // thread, so handlers that touch controls must marshal to the UI thread.
            RaiseParametersUpdated(first);
            _monitoringThread = new Thread(() =>
            {
                while (_monitoring)
                {
                    // The sleep comes before each reading, so a stop may wait up to one period
                    // plus one reading in Join.
                    Thread.Sleep(period);
                    try
                    {
                        ParametersTree pars = ReadParameters();
                        // Checked again so that a reading finished after the stop is not raised.
                        if (_monitoring)
                        {
                            RaiseParametersUpdated(pars);
                        }
                    }
                    catch (Exception)
                    {
                        // the device missed a reading: the next one tries again
                    }
                }
            }) { IsBackground = true };
            // As a background thread it does not keep the process alive.
            _monitoringThread.Start();
        }

        private void StopModbusMonitoring()
        {
            _monitoring = false;
            // Join would never return if this ran on the monitoring thread itself, as from a
            // ParametersUpdated handler.
            if (_monitoringThread != null)
            {
                _monitoringThread.Join();
                _monitoringThread = null;
            }
        }

        private void RaiseParametersUpdated(ParametersTree pars)
        {
            // Copied to a local so a handler removed between the check and the call can't leave a
            // null to invoke.
            ParametersUpdatedhandler handler = ParametersUpdated;
            if (handler != null)
            {
                handler(pars);
            }
        }

        /// <summary>Writes the values to a new text file in the temporary folder; returns its name.</summary>
        private string PrintParameters(ParametersTree pars)
        {
            // Expects the shape ReadParameters builds: one root, categories below it,
            // GenericParameter items below those.
            GenericTreeItem root = pars.NodesTreeWithCategoriesAndParameters[0];
            StringBuilder text = new StringBuilder();
            text.AppendLine(root.Desc + " - " + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture));
            foreach (GenericTreeItem category in root.Children)
            {
                text.AppendLine();
                text.AppendLine("[" + category.Desc + "]");
                foreach (GenericTreeItem parameter in category.Children)
                {
                    text.AppendLine(parameter.Desc + " = " + ((GenericParameter)parameter.LinkedItem).Value);
                }
            }
            // The millisecond timestamp gives each call its own file name in the temporary folder.
            string fileName = Path.Combine(Path.GetTempPath(), "ModbusValues_" + DateTime.Now.ToString("yyyyMMdd_HHmmss_fff", CultureInfo.InvariantCulture) + ".txt");
            File.WriteAllText(fileName, text.ToString());
            return fileName;
        }

        /// <summary>
        /// Writes the test's parameters, starts the test by its number and waits for the device's
        /// result (Ok when passed; Ko when failed or not ended within the tests' timeout).
        /// </summary>
        private ModbusTest RunTest(ModbusTest test)
        {
            Library modbus = Modbus;
            const string tests = "deviceDescription/tests";
            // Parameters are written as one block starting at parametersRegister, each converted
            // by ToRegister; with none, this write is skipped.
            if (test.ParameterList.Count > 0)
            {
                ushort[] values = test.ParameterList.ConvertAll(p => p.ToRegister()).ToArray();
                modbus.WriteMultipleRegisters(Address, Register(tests, "parametersRegister"), values);
            }
            // Writing the test's Id to commandRegister starts the test on the device.
            modbus.WriteSingleRegister(Address, Register(tests, "commandRegister"), test.Id);

            ushort resultRegister = Register(tests, "resultRegister");
            // The timeout attribute is parsed as a ushort, so the wait is at most 65535 ms.
            DateTime end = DateTime.Now.AddMilliseconds(Register(tests, "timeout"));
            ushort result = TestRunning;
            // Polls every 100 ms until the result leaves TestRunning or the deadline passes; with
            // a timeout of 0 no read happens and the result stays TestRunning.
            while (result == TestRunning && DateTime.Now < end)
            {
                Thread.Sleep(100);
                result = modbus.ReadHoldingRegisters(Address, resultRegister, 1)[0];
            }
            // Only TestPassed gives Ok; a result still running at the deadline, or any other
            // value, gives Ko.
            test.TestResult = result == TestPassed ? Library.enErrorSendTest.Ok : Library.enErrorSendTest.Ko;
            return test;
        }

        #endregion
    }
}
