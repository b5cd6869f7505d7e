/*
 * Drives a Modbus device through one ProtocolManager instance that this class owns. The
 * constructor calls RecreateProtocolInstance, which builds that instance from ModbusProtocolInfos
 * and the ini file COM port and subscribes to its ParametersUpdated event. Monitoring, logging,
 * standby, printing and value reads are then sent to it through LaunchInBackground; all but
 * printing and value reads are skipped when the instance is null. Parameter trees it reports are
 * stored on the first device of AppHelper.Mdev and passed on to this class's subscribers.
 * Configuration transfers throw, and firmware updates run through the UPDFRW tool on the same COM
 * port.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Xml;
using AFDIM;
using CalraVia.Core;
using CalraVia.Core.Exceptions;
using CalraVia.Core.FileManagement;
using CalraVia.Core.ParametersManagement;
using CalraVia.Core.Utils;
using CalraVia.GUIDirector.Localization;
using CalraVia.GUIDirector.Managers;
using static CalraVia.GUIDirector.Utilities.GenericUtilities;
using CalraVia.GUIDirector.Protocol.ProtocolInfos;
using CalraVia.GUIMasterCommon;
using CalraVia.Protocol.ProtocolManager;
using CalraVia.Protocol.ProtocolManager.Model;
using CalraVia.Protocol.ProtocolManager.Parameters;
using CalraVia.Protocol.ProtocolManager.Providers;
using CalraVia.Converters.XmlToXml;
using System.IO;

namespace CalraVia.GUIDirector.Protocol.ProtocolManagers
{
    internal class ModbusManager : ProtocolManagerBase, IProtocolManager
    {
        #region IProtocolManager Members

        private const string defaultWorkingSessionMode = "1";
        private ParametersUpdatedhandler _parametersUpdated;
        public event ParametersUpdatedhandler ParametersUpdated
        {
            add
            {
                _parametersUpdated += value;
            }
            remove
            {
                _parametersUpdated -= value;
            }
        }

        CalraVia.Protocol.ProtocolManager.ProtocolManager _protocolManager;

        /// <summary>
        /// DeviceAttributes must be assigned before RecreateProtocolInstance, which reads its
        /// ProtocolInformations.
        /// </summary>
        internal ModbusManager(DeviceAttributes deviceAttributes, string timeZone)
        {         
            TimeZone = timeZone;
            DeviceAttributes = deviceAttributes;
            RecreateProtocolInstance();
        }

        /// <summary>
        /// Publishes a one-device Modbus description in AppHelper.Mdev, and the parameters handler
        /// below writes into that device. If ProtocolInformations is not a ModbusProtocolInfos, the
        /// as cast yields null and reading WorkingSession throws.
        /// </summary>
        public void CreateMultiDeviceInfo()
        {
            MultiDeviceInfo mdev = new MultiDeviceInfo();
            ModbusProtocolInfos protocolInformations = DeviceAttributes.ProtocolInformations as ModbusProtocolInfos; 
            mdev.ManagedProtocolProvider = ManagedProtocolProvider.MODBUS;
            mdev.DefaultAllowedProtocols = SupportedProtocol.MODBUS;
            //Check Mdev creation
            MODBUSSingleDeviceInfo singleDev = new MODBUSSingleDeviceInfo
                                                   {
                                                       WorkingSessionType = protocolInformations.WorkingSession,
                                                       WorkingSessionPassword = protocolInformations.WorkingSessionPassword
                                                   };
            mdev.AddDevice(singleDev);
            AppHelper.Mdev = mdev;
        }

        public void UploadConfiguration(CalraVia.Protocol.ProtocolManager.ProtocolManager protocolManager, Form parent, out bool operationCorrectlyCompleted, List<BTFileInfo> fileLIst, object extraRules, string tmpFolder)
        {
            // Always throws a localized BTException, so the out flag is never observed by callers.
            throw new BTException(Localize.GetString("err.NotImplementedOperationForProtocol", "Upload Configuration", "Modbus"));            
        }

        public void DownloadConfiguration(CalraVia.Protocol.ProtocolManager.ProtocolManager protocolManager, XmlDocument project, Form parent, out bool operationCorrectlyCompleted, List<BTFileInfo> fileListRx, object extraRules, string tmpFolder, string confDir)
        {
            throw new BTException(Localize.GetString("err.NotImplementedOperationForProtocol", "Download Configuration", "Modbus"));
        }

        public void UpdateFirmware(CalraVia.Protocol.ProtocolManager.ProtocolManager protocolManager, Form parent, out bool operationCorrectlyCompleted, List<BTFileInfo> fileListRx, object extraRules)
        {
            // Puts the Modbus handler into standby before the firmware tool runs on the port
            // number read below.
            CloseSession();
            UPDFRW upd = new UPDFRW();
            string ret = string.Empty;
            // The description file is looked up under the application data folder plus the
            // confFilePath property, not next to the assembly as in RecreateProtocolInstance.
            string file = Path.Combine(Path.Combine(AppFolderManager.AppDataFolder, PropertyParser.GetProperty("appParams/protocol/confFilePath")), "DeviceDescription.xml");

            upd.Init(file, ref ret);    

            // A ret of "false" in any letter case becomes the not-implemented error; any other
            // text lets the update go on.
            if (ret.ToUpper().Equals("FALSE"))
            {
                throw new BTException(Localize.GetString("err.NotImplementedOperationForProtocol", "Update Firmware", "Modbus"));
            }

            upd.Logging = LogManager.GetLogLevel() > 0;
            upd.UICulture = AppAttributes.Language;
            upd.BaudRate = UPDFRW.enBaudRate.B38400;
            upd.ProtocolMode = UPDFRW.enProtocolMode.RS485;
            // When the brand matches none of the three checks, Brand keeps whatever default UPDFRW
            // gives it.
            if (BrandHelper.IsBrandCalraVia(AppAttributes.Brand))
            {
                upd.Brand = UPDFRW.enBrand.CalraVia;
            }
            else if (BrandHelper.IsBrandCalberix(AppAttributes.Brand))
            {
                upd.Brand = UPDFRW.enBrand.Calberix;
            }
            else if (BrandHelper.IsBrandVeldenia(AppAttributes.Brand))
            {
                upd.Brand = UPDFRW.enBrand.Veldenia;

            }
            upd.PathCommonApplicationData = AppFolderManager.AppDataFolder;
            upd.PathMyDocument = AppFolderManager.MyDocumentsFolder;
            // The port comes from this manager's own instance, not from the protocolManager
            // argument.
            upd.CommPort = _protocolManager.CurrentProtocolProvider.ComPortNum;

            upd.RunAction();
            // Reported as completed whenever RunAction returns without an exception.
            operationCorrectlyCompleted = true;
        }

        public void CloseSession()
        {
            if (_protocolManager != null)
            {
                _protocolManager.LaunchInBackground(BackgroundOperationType.ModbusHandlerStandbyMode);
            }
        }

        /// <summary>
        /// Drops the reference; the methods that check for null then do nothing until
        /// RecreateProtocolInstance runs again.
        /// </summary>
        public void Dispose()
        {
            if (_protocolManager != null)
            {
                _protocolManager = null;
            }
        }

        /// <summary>
        /// The old instance's handler is detached first, so a replaced manager can no longer write
        /// into AppHelper.Mdev or raise this class's event.
        /// </summary>
        public void RecreateProtocolInstance()
        {
            if (_protocolManager != null)
            {   
                UnassignProtocolManagerEvents();
                _protocolManager = null;
            }
       
            _protocolManager = new CalraVia.Protocol.ProtocolManager.ProtocolManager();

            // the device of appParams, on the serial port of the ini file ([Modbus] ComPort: port COM<n>, 1 until set)
            ModbusProtocolInfos protocolInformations = (ModbusProtocolInfos)DeviceAttributes.ProtocolInformations;
            // int.Parse throws FormatException on non-numeric text, so DeviceAddress and Bauderate
            // must hold decimal integers; for example, "38400" becomes 38400.
            _protocolManager.CurrentProtocolProvider.DeviceAddress = int.Parse(protocolInformations.DeviceAddress);
            _protocolManager.CurrentProtocolProvider.BaudRate = int.Parse(protocolInformations.Bauderate);
            // Joins the assembly folder, the relative ConfFilePath and the file name; with
            // ConfFilePath "Conf", this gives <assembly folder>\Conf\DeviceDescription.xml. A
            // rooted ConfFilePath makes Path.Combine drop the assembly folder.
            _protocolManager.CurrentProtocolProvider.DeviceDescriptionFile = Path.Combine(Path.GetDirectoryName(typeof(ModbusManager).Assembly.Location), protocolInformations.ConfFilePath, "DeviceDescription.xml");
            // Writing the default first guarantees that GetValue below finds an entry to parse.
            if (!IniFileManager.HasEntry("Modbus", "ComPort"))
            {
                IniFileManager.SetValue("Modbus", "ComPort", "1");
            }
            _protocolManager.CurrentProtocolProvider.ComPortNum = int.Parse(IniFileManager.GetValue("Modbus", "ComPort"));

            AssignProtocolManagerEvents();
        }

        public CalraVia.Protocol.ProtocolManager.ProtocolManager GetProtocolManagerInstance()
        {
            return _protocolManager;
        }

        private void AssignProtocolManagerEvents()
        {
            if (_protocolManager != null)
            {
                _protocolManager.ParametersUpdated += _protocolManager_ParametersUpdated;
            }    
        }

        private void UnassignProtocolManagerEvents()
        {
            if (_protocolManager != null)
            {
               _protocolManager.ParametersUpdated -= _protocolManager_ParametersUpdated;
            }
        }

        /// <summary>
        /// The flag is boxed because LaunchInBackground takes its argument by ref as an object.
        /// </summary>
        public void ActivateLogging(bool active)
        {
            if (_protocolManager != null)
            {
                object obj = active;
                _protocolManager.LaunchInBackground(BackgroundOperationType.ModbusHandlerLog, ref obj);
            }
        }

        /// <summary>
        /// Relies on AppHelper.Mdev holding at least one device, as CreateMultiDeviceInfo ensures.
        /// The tree is stored before subscribers are notified, so a subscriber reading Mdev sees
        /// the new tree.
        /// </summary>
        void _protocolManager_ParametersUpdated(ParametersTree pars)
        {
            // the tree read is the device's parameters (GenericUtilities.GetModbusNodeList)
            AppHelper.Mdev.DeviceInfos[0].DeviceParametersSet = pars;
            if (_parametersUpdated != null)
            {
                _parametersUpdated(pars);
            }
        }

        public void StopMonitoring()
        {
            if (_protocolManager != null)
            {
                _protocolManager.LaunchInBackground(BackgroundOperationType.ModbusHandlerStopMonitoring);
            }    
        }

        public void StartMonitoring()
        {
            if (_protocolManager != null)
            {
                _protocolManager.LaunchInBackground(BackgroundOperationType.ModbusHandlerStartMonitoring);
            }    
        }

        /// <summary>
        /// No null check here: the operation writes its result into fn through ref, and anything
        /// that is not a string comes back as null.
        /// </summary>
        public string PrintToFile()
        {
               object fn = null;
               _protocolManager.LaunchInBackground(BackgroundOperationType.ModbusHandlerPrintToFile, ref fn);
               return fn as string;
        }

        /// <summary>
        /// obj is forwarded as the extra argument and the value comes back through ret, which stays
        /// null if the operation sets nothing.
        /// </summary>
        public object GetDataForControl(object obj)
        {
            object ret = null;
            _protocolManager.LaunchInBackground(BackgroundOperationType.ModbusHandlerGetDataForControl, ref ret, obj);
            return ret;
        }

        #endregion
    }
}
