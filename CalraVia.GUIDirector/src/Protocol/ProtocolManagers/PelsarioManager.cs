/*
 * Adapts PELSARIO devices to IProtocolManager. Like BTEsuManager, it offers no monitoring or
 * printing and keeps no session, throwing a localized BTException or returning null instead.
 * CreateMultiDeviceInfo publishes a one-device description in AppHelper.Mdev, while the static
 * CreateSingleDeviceInfo builds the same device without publishing it. Both read
 * PELSARIOProtocolInfos and need the first USB id entry in vendor;product form. A ProtocolManager
 * is created in the constructor and again on each RecreateProtocolInstance call.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Xml;
using CalraVia.Converters.XmlToXml;
using CalraVia.Core;
using CalraVia.Core.Exceptions;
using CalraVia.Core.FileManagement;
using CalraVia.Core.ParametersManagement;
using CalraVia.Core.Utils;
using CalraVia.GUIDirector.Localization;
using CalraVia.GUIDirector.Managers;
using CalraVia.GUIDirector.Protocol.ProtocolInfos;
using static CalraVia.GUIDirector.Utilities.GenericUtilities;
using CalraVia.GUIMasterCommon;
using CalraVia.Protocol.ProtocolManager;
using CalraVia.Protocol.ProtocolManager.Model;
using CalraVia.Protocol.ProtocolManager.Parameters;
using CalraVia.Protocol.ProtocolManager.Providers;

namespace CalraVia.GUIDirector.Protocol.ProtocolManagers
{
    internal class PelsarioManager : ProtocolManagerBase, IProtocolManager
    {
        #region IProtocolManager Members

        private const string skinFileName = "skin.essential.xtz";
        private ParametersUpdatedhandler _parametersUpdated;
        protected CalraVia.Protocol.ProtocolManager.ProtocolManager _protocolManager;
        private DeviceAttributes _deviceAttributes;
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

        internal PelsarioManager(DeviceAttributes deviceAttributes, string timeZone)
        {
            TimeZone = timeZone;
            DeviceAttributes = deviceAttributes;  
            RecreateProtocolInstance();
        }

        /// <summary>
        /// DefaultAllowedProtocols ends up as protocolInformations.SupportedProtocols, since that
        /// assignment comes last.
        /// </summary>
        public virtual void CreateMultiDeviceInfo()
        {
            MultiDeviceInfo mdev = new MultiDeviceInfo();
            mdev.ManagedProtocolProvider = ManagedProtocolProvider.PELSARIO;
            mdev.DefaultAllowedProtocols = SupportedProtocol.MODBUS;
            mdev.ClearDevices();
            PELSARIOProtocolInfos protocolInformations = DeviceAttributes.ProtocolInformations as PELSARIOProtocolInfos;
            mdev.DefaultAllowedProtocols = protocolInformations.SupportedProtocols;
            //Check Mdev creation
            PELSARIOSingleDeviceInfo singleDev = new PELSARIOSingleDeviceInfo();
            // The Ethernet code is passed as null, and the USB code is also stored as
            // ObjectModelUSBSerial.
            singleDev.SetDeviceCodes(null, protocolInformations.DeviceCodeUSB, protocolInformations.DeviceID);
            singleDev.ObjectModelUSBSerial = protocolInformations.DeviceCodeUSB;
            // Only the first entry is used; for example, "1234;5678" gives DfuVid "1234" and
            // DfuPid "5678". An entry without a semicolon makes the index 1 read throw
            // IndexOutOfRangeException.
            singleDev.DfuVid = protocolInformations.UsbVIdsPids[0].Split(new[] { ';' })[0];
            singleDev.DfuPid = protocolInformations.UsbVIdsPids[0].Split(new[] { ';' })[1];
            singleDev.ManagedFirmwareVersion = protocolInformations.ManagedFirmwareVersion;
            singleDev.ServicePackPassword = protocolInformations.ServicePackPassword;
            singleDev.ConfPwd = protocolInformations.ConfPwd;
            mdev.AddDevice(singleDev);
            // Debug mode is only switched on here; otherwise the new MultiDeviceInfo keeps its own
            // default.
            if (GlobalProperties.GetDebugMode())
                mdev.DebugMode = true;
            AppHelper.Mdev = mdev;
        }       

        public void Dispose()
        {
            //no specific disposition needed
        }

        /// <summary>
        /// Each call builds a fresh ProtocolManager, and the previous one is no longer referenced.
        /// </summary>
        public void RecreateProtocolInstance()
        {
            _protocolManager = new CalraVia.Protocol.ProtocolManager.ProtocolManager();
        }

        public void StartMonitoring()
        {
            throw new BTException(Localize.GetString("err.NotImplementedOperationForProtocol", "Start Monitoring", "Pelsario"));
        }

        public void StopMonitoring()
        {
            throw new BTException(Localize.GetString("err.NotImplementedOperationForProtocol", "Stop Monitoring", "Pelsario"));
        }

        public object GetDataForControl(object obj)
        {
            //no values are read from the device while the project is edited
            return null;
        }

        public string PrintToFile()
        {
            throw new BTException(Localize.GetString("err.NotImplementedOperationForProtocol", "Print To File", "Pelsario"));
        }

        public void CloseSession()
        {
            //no session stays open between operations
        }

        public void ActivateLogging(bool active)
        {
            // Writes the same global level that BTEsuManager writes, so the last call from either
            // manager decides its value.
            GlobalProperties.BtESUlog = active ? LogManager.GetLogLevel() : 0;
        }

        public void DownloadConfiguration(CalraVia.Protocol.ProtocolManager.ProtocolManager protocolManager, XmlDocument project, Form parent, out bool operationCorrectlyCompleted, List<BTFileInfo> fileListRx, object extraRules, string tmpFolder, string confDir)
        {
            operationCorrectlyCompleted = false;
        }

        #endregion

        #region static Helpers

        /// <summary>
        /// Builds the same device as CreateMultiDeviceInfo but returns it to the caller instead of
        /// adding it to AppHelper.Mdev; no debug flag or allowed protocols are involved.
        /// </summary>
        internal static PELSARIOSingleDeviceInfo CreateSingleDeviceInfo(DeviceAttributes deviceAttributes)
        {
            PELSARIOProtocolInfos protocolInformations = deviceAttributes.ProtocolInformations as PELSARIOProtocolInfos;
            PELSARIOSingleDeviceInfo singleDev = new PELSARIOSingleDeviceInfo();
            singleDev.SetDeviceCodes(null, protocolInformations.DeviceCodeUSB, protocolInformations.DeviceID);
            singleDev.ObjectModelUSBSerial = protocolInformations.DeviceCodeUSB;
            singleDev.DfuVid = protocolInformations.UsbVIdsPids[0].Split(new[] { ';' })[0];
            singleDev.DfuPid = protocolInformations.UsbVIdsPids[0].Split(new[] { ';' })[1];
            singleDev.ManagedFirmwareVersion = protocolInformations.ManagedFirmwareVersion;
            singleDev.ServicePackPassword = protocolInformations.ServicePackPassword;
            singleDev.ConfPwd = protocolInformations.ConfPwd;
            return singleDev;
        }       

        #endregion
    }
}
