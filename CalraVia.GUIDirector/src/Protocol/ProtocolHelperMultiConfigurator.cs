/*
 * Builds the multi-device request that a ProtocolManager runs, and launches the protocol GUI for
 * it. Callers build each SingleDeviceInfo with the static CreateSingleDeviceInfo, which picks a
 * BTESU or PELSARIO manager from DeviceAttributes.Protocol and attaches the operation infos. They
 * then hand it to AddSingleDeviceInfo on the shared instance, which also sets the provider of the
 * multi-device info. The upload, download, device-info and working-mode methods each pass that
 * accumulated MultiDeviceInfo to LaunchGUI with the same application settings.
 * ResetMultiDeviceInfo starts a fresh collection, and CheckIfOperationIsAllowed checks the devices
 * beforehand, reporting the first missing parameter by its localized name.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Windows.Forms;
using CalraVia.Protocol.ProtocolManager;
using CalraVia.Protocol.ProtocolManager.Model;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIDirector.Protocol.ProtocolManagers;
using CalraVia.GUIDirector.Protocol.ProtocolInfos;
using CalraVia.Protocol.ProtocolManager.Parameters;
using CalraVia.Core.FileManagement;
using CalraVia.GUIMasterCommon;

namespace CalraVia.GUIDirector.Protocol
{
    /// <summary>
    /// Applied Singleton pattern
    /// </summary>
    internal class ProtocolHelperMultiConfigurator
    {
        //Instance variable
        private static ProtocolHelperMultiConfigurator _instance = null;
        //Variable used in order to obtain thread safe singleton
        private static object _lockObj = new object();

        //Variables
        private ProtocolManager _protocolManager;
        private MultiDeviceInfo _multiDeviceInfo;

        /// <summary>
        /// Method used to retrieve the instance of the singleton
        /// </summary>
        /// <returns></returns>
        public static ProtocolHelperMultiConfigurator GetInstance()
        {
            // The lock makes the null check and the creation one step, so two threads calling at
            // the same time get the same instance.
            lock (_lockObj)
            {
                return _instance == null ? _instance = new ProtocolHelperMultiConfigurator() : _instance;
            }
        }

        /// <summary>
        /// Method used to delete the istance of the singleton
        /// </summary>
        public static void ReleaseInstance()
        {
            // The next GetInstance call builds a new instance with a new ProtocolManager and an
            // empty MultiDeviceInfo. Callers still holding the old instance keep using it.
            _instance = null;
        }

        /// <summary>
        /// Private constructor
        /// </summary>
        private ProtocolHelperMultiConfigurator()
        {
            // This one ProtocolManager is reused by every LaunchGUI call of the instance.
            _protocolManager = new ProtocolManager();
            _multiDeviceInfo = new MultiDeviceInfo();
        }

        /// <summary>
        /// Multidevice info parameters
        /// </summary>
        internal MultiDeviceInfo MultiDeviceInfo
        {
            get
            {
                // After ResetMultiDeviceInfo, a reference obtained earlier is no longer the object
                // that the GUI methods pass on.
                return _multiDeviceInfo;
            }
        }

        /// <summary>
        /// Method used in order to add a single device info into the list
        /// </summary>
        /// <param name="singleDeviceInfo"></param>
        internal void AddSingleDeviceInfo(SingleDeviceInfo singleDeviceInfo)
        {
            // The provider follows the type of the last device added, so adding a BTESU device and
            // then a PELSARIO device leaves PELSARIO. A type matching neither case leaves the
            // provider unchanged.
            if (singleDeviceInfo is BTESUSingleDeviceInfo)
                _multiDeviceInfo.ManagedProtocolProvider = ManagedProtocolProvider.BTESU;
            if (singleDeviceInfo is PELSARIOSingleDeviceInfo)
                _multiDeviceInfo.ManagedProtocolProvider = ManagedProtocolProvider.PELSARIO;

            _multiDeviceInfo.AddDevice(singleDeviceInfo);
        }

        /// <summary>
        /// Method used in order to create single device info
        /// </summary>
        /// <param name="deviceAttributes"></param>
        private static SingleDeviceInfo CreateSingleDeviceInfo(DeviceAttributes deviceAttributes)
        {
            // Any protocol other than BTESU or PELSARIO throws NotImplementedException, so a new
            // provider needs a case here and in CreateProtocolOperationInfo.
            switch (deviceAttributes.Protocol)
            {
                case ManagedProtocolProvider.BTESU:
                    return BTEsuManager.CreateSingleDeviceInfo(deviceAttributes);
                case ManagedProtocolProvider.PELSARIO:
                    return PelsarioManager.CreateSingleDeviceInfo(deviceAttributes);
                default:
                    throw new NotImplementedException();
            }
        }

        /// <summary>
        /// Method used in order to create protocol operation info
        /// </summary>
        /// <param name="deviceAttributes"></param>
        /// <param name="operationType"></param>
        /// <param name="fileList"></param>
        /// <param name="extraRules"></param>
        private static List<ProtocolOperationInfo> CreateProtocolOperationInfo(DeviceAttributes deviceAttributes, OperationType operationType, List<BTFileInfo> fileList, List<ExtraFileRule> extraRules)
        {
            // BTESU yields exactly one operation wrapped in a list, while PELSARIO returns
            // whatever list its builder gives.
            switch (deviceAttributes.Protocol)
            {
                case ManagedProtocolProvider.BTESU:
                    return new List<ProtocolOperationInfo> { CreateBTESUProtocolOperationInfo (operationType, fileList, extraRules) };
                case ManagedProtocolProvider.PELSARIO:
                    return CreatePELSARIOProtocolOperationInfo(operationType, fileList, extraRules);
                default:
                    throw new NotImplementedException();
            }
        }

        private static List<ProtocolOperationInfo> CreatePELSARIOProtocolOperationInfo(OperationType operationType, List<BTFileInfo> fileList, List<ExtraFileRule> extraRules)
        {
            return null;
        }


        /// <summary>
        /// Each supported operation type maps to one ProtocolOperationInfo. Upload and firmware
        /// update also turn each extra rule into a receive or transmit rule; a null extraRules
        /// simply adds none.
        /// </summary>
        private static ProtocolOperationInfo CreateBTESUProtocolOperationInfo(OperationType operationType, List<BTFileInfo> fileList, List<ExtraFileRule> extraRules)
        {
            ProtocolOperationInfo protocolOperationInfo;
            switch (operationType)
            {
                case OperationType.START_UPLOAD:
                    protocolOperationInfo = new ProtocolOperationInfo(OperationType.START_UPLOAD, fileList, 5000);
                    // Uploaded files are based in the application's tmp folder, the same folder
                    // that the GUI methods pass to LaunchGUI.
                    protocolOperationInfo.CodeBaseForUploadedFiles = AppFolderManager.GetFolder(FolderTypes.tmp);
                    if (extraRules != null)
                        extraRules.ForEach((rule) => {
                            // Only Dir and RxAction of each rule are read for an upload.
                            protocolOperationInfo.AddRuleRx(rule.Dir, rule.RxAction);
                        });
                    break;
                case OperationType.START_DOWNLOAD:
                    protocolOperationInfo = new ProtocolOperationInfo(OperationType.START_DOWNLOAD, fileList);
                    break;
                case OperationType.START_FW_UPDATE:
                    protocolOperationInfo = new ProtocolOperationInfo(OperationType.START_FW_UPDATE, fileList, 5000);
                    if (extraRules != null)
                        extraRules.ForEach((rule) =>
                            {
                                // Firmware-update rules carry the transmit action and the
                                // configuration-dependence flag.
                                protocolOperationInfo.AddRuleTx(rule.Dir, rule.TxAction, rule.ConfDependent);
                            });
                    break;
                case OperationType.START_GET_DEVICE_INFO:
                    // A device-info request takes no file list, so fileList and extraRules are not
                    // used for it.
                    protocolOperationInfo = new ProtocolOperationInfo(OperationType.START_GET_DEVICE_INFO);
                    break;
                case OperationType.START_GET_FW_WORKING_MOD:
                    protocolOperationInfo = new ProtocolOperationInfo(OperationType.START_GET_FW_WORKING_MOD, fileList);
                    // The working-mode request stores the rule list itself, which may be null,
                    // instead of adding the rules one by one.
                    protocolOperationInfo.XtrFilesRulesTx = extraRules;
                    break;
                default:
                    throw new NotImplementedException();
            }
            return protocolOperationInfo;
        }

        internal void ResetMultiDeviceInfo()
        {
            // Replaces the collection rather than clearing it, which also drops the provider and
            // the default allowed protocols set before.
            _multiDeviceInfo = new MultiDeviceInfo();
        }

        internal void SetDefaultAllowedProtocol(SupportedProtocol protocol)
        {
            _multiDeviceInfo.DefaultAllowedProtocols = protocol;
        }

        /// <summary>
        /// A single device allows PELSARIO_BTESU; any other count, zero included, allows PELSARIO
        /// only.
        /// </summary>
        internal static SupportedProtocol CreateDefaultAllowedProtocol(int numberOfDevices, OperationType operationType)
        {
            if (numberOfDevices == 1)
                return SupportedProtocol.PELSARIO_BTESU;
            else
                return SupportedProtocol.PELSARIO;
        }

        internal static SingleDeviceInfo CreateSingleDeviceInfo(
            DeviceAttributes deviceAttributes,
            Guid guid,
            string macAddress,
            string ipAddress,
            string passwordOpen,
            string servicePackFullPath,
            OperationType operationType,
            List<BTFileInfo> fileListRx,
            List<ExtraFileRule> extraRules)
        {
            // The protocol-specific device object is created first, then the common connection
            // fields are set on it, then its operations are attached.
            SingleDeviceInfo singleDeviceInfo = ProtocolHelperMultiConfigurator.CreateSingleDeviceInfo(deviceAttributes);
            singleDeviceInfo.Guid = guid;
            singleDeviceInfo.MacAddress = macAddress;
            singleDeviceInfo.IpAddress = ipAddress;
            singleDeviceInfo.OpenPassword = passwordOpen;
            singleDeviceInfo.ServicePackFullPath = servicePackFullPath;

            // For BTESU this loop adds exactly one operation.
            List<ProtocolOperationInfo> protocolOperationInfos = ProtocolHelperMultiConfigurator.CreateProtocolOperationInfo(deviceAttributes, operationType, fileListRx, extraRules);
            foreach (var protocolOperationInfo in protocolOperationInfos)
                singleDeviceInfo.AddOperation(protocolOperationInfo);
            return singleDeviceInfo;
        }

        internal void UploadConfiguration(bool isMonoconfigurator, Form parent)
        {
            bool operationResult;
            // A mono-configurator hides the UPnP selection; otherwise it is shown.
            _protocolManager.LaunchGUI(
                parent,
                GenericUtilities.ThemeParser,
                AppAttributes.SoftwareFriendlyName,
                AppAttributes.Language,
                AppAttributes.Brand,
                AppFolderManager.GetFolder(FolderTypes.tmp),
                _multiDeviceInfo,
                isMonoconfigurator ? UPNPSelectionMode.NOT_VISIBLE : UPNPSelectionMode.VISIBLE,
                AppFolderManager.GetFolder(FolderTypes.LocalizedStringsT1),
                (short)CalraVia.GUIMasterCommon.LogManager.GetLogLevel(),
                AppAttributes.TimeZone,
                CalraVia.GUIMasterCommon.GlobalProperties.GetCheckMode(),
                false,
                true,
                out operationResult);
        }

        internal void DownloadConfiguration(bool isMonoconfigurator, Form parent, out bool operationCorrectlyCompleted)
        {
            // Differs from UploadConfiguration only in that the completion flag is handed back to
            // the caller.
            _protocolManager.LaunchGUI(
                parent,
                GenericUtilities.ThemeParser,
                AppAttributes.SoftwareFriendlyName,
                AppAttributes.Language,
                AppAttributes.Brand,
                AppFolderManager.GetFolder(FolderTypes.tmp),
                _multiDeviceInfo,
                isMonoconfigurator ? UPNPSelectionMode.NOT_VISIBLE : UPNPSelectionMode.VISIBLE,
                AppFolderManager.GetFolder(FolderTypes.LocalizedStringsT1),
                (short)CalraVia.GUIMasterCommon.LogManager.GetLogLevel(),
                AppAttributes.TimeZone,
                CalraVia.GUIMasterCommon.GlobalProperties.GetCheckMode(),
                false,
                true,
                out operationCorrectlyCompleted);
        }

        internal void RequestDeviceInfos(bool isMonoconfigurator, Form parent, out bool operationCorrectlyCompleted)
        {
            // The call is identical to DownloadConfiguration's, so the work requested depends on
            // the operations attached to the devices in _multiDeviceInfo.
            _protocolManager.LaunchGUI(
                parent,
                GenericUtilities.ThemeParser,
                AppAttributes.SoftwareFriendlyName,
                AppAttributes.Language,
                AppAttributes.Brand,
                AppFolderManager.GetFolder(FolderTypes.tmp),
                _multiDeviceInfo,
                isMonoconfigurator ? UPNPSelectionMode.NOT_VISIBLE : UPNPSelectionMode.VISIBLE,
                AppFolderManager.GetFolder(FolderTypes.LocalizedStringsT1),
                (short)CalraVia.GUIMasterCommon.LogManager.GetLogLevel(),
                AppAttributes.TimeZone,
                CalraVia.GUIMasterCommon.GlobalProperties.GetCheckMode(),
                false,
                true,
                out operationCorrectlyCompleted);
        }

        internal void UpdateFwWorkingMode(bool isMonoconfigurator, Form parent, out bool operationCorrectlyCompleted)
        {
            // Like the other GUI methods, this call relies on the devices added beforehand
            // carrying the working-mode operation.
            _protocolManager.LaunchGUI(
                parent,
                GenericUtilities.ThemeParser,
                AppAttributes.SoftwareFriendlyName,
                AppAttributes.Language,
                AppAttributes.Brand,
                AppFolderManager.GetFolder(FolderTypes.tmp),
                _multiDeviceInfo,
                isMonoconfigurator ? UPNPSelectionMode.NOT_VISIBLE : UPNPSelectionMode.VISIBLE,
                AppFolderManager.GetFolder(FolderTypes.LocalizedStringsT1),
                (short)CalraVia.GUIMasterCommon.LogManager.GetLogLevel(),
                AppAttributes.TimeZone,
                CalraVia.GUIMasterCommon.GlobalProperties.GetCheckMode(),
                false,
                true,
                out operationCorrectlyCompleted);
        }

        /// <summary>
        /// Method used in order to save files to be unzipped into firmware folder
        /// </summary>
        /// <param name="singleDeviceInfo"></param>
        internal static void ManageUploadResult(SingleDeviceInfo singleDeviceInfo, string tmpFolder, DeviceAttributes deviceAttributes)
        {
            // Only BTESU devices get upload-result handling; any other device type returns without
            // action.
            if (singleDeviceInfo is BTESUSingleDeviceInfo)
                BTEsuManager.ManageUploadResult(singleDeviceInfo as BTESUSingleDeviceInfo, tmpFolder, deviceAttributes);

        }


        #region PROTOCOL INFO EXTRACTION METHODS
        internal static bool CheckIfOperationIsAllowed(
            OperationType operationType,
            List<CalraVia.GUI.PlantManager.Model.Device> devices,
            out string missingParameter)
        {
            bool checkServicePack = false;
            switch (operationType)
            {
                // Only this operation also requires a service pack on each device.
                case OperationType.START_GET_FW_WORKING_MOD:
                    checkServicePack = true;
                    break;
            }
            return CommonCheckIfOperationIsAllowed(devices, checkServicePack, out missingParameter);
        }

        private static bool CommonCheckIfOperationIsAllowed(List<CalraVia.GUI.PlantManager.Model.Device> devices, bool checkServicePack, out string missingParameter)
        {
            missingParameter = null;
            // MAC address and open password are required for every device whenever the list holds
            // zero or several devices.
            bool checkMacAddress = true;
            bool checkPasswordOpen = true;
            if (devices.Count == 1) // If there is only one device, MAC and PWD_OPEN can be not configured
            {
                checkMacAddress = false;
                checkPasswordOpen = false;
            }

            // Stops at the first failing device, so missingParameter names only that device's
            // first gap. An empty list passes, leaving missingParameter null.
            foreach (var device in devices)
                if (!CommonCheckIfOperationIsAllowed(device, checkMacAddress, checkPasswordOpen, checkServicePack, out missingParameter))
                    return false;
            return true;
        }

        private static bool CommonCheckIfOperationIsAllowed(CalraVia.GUI.PlantManager.Model.Device device, 
                                                    bool checkMacAddress,
                                                    bool checkPasswordOpen,
                                                    bool checkServicePack,
                                                    out string missingParameter)
        {
            missingParameter = null;
            // A null device fails with missingParameter left null, so a false result does not
            // always come with a parameter name.
            if (device == null)
                return false;
            // The checks run in the order MAC address, open password, service pack. For example, a
            // device lacking both a MAC address and a service pack reports only the MAC address.
            if (checkMacAddress &&
               string.IsNullOrEmpty(device.MacAddress))
            {
                missingParameter = Localization.Localize.GetString("macAddress");
                return false;
            }

            if (checkPasswordOpen &&
               string.IsNullOrEmpty(device.PasswordOpen))
            {
                missingParameter = Localization.Localize.GetString("passwordOpen");
                return false;
            }

            if (checkServicePack &&
               string.IsNullOrEmpty(device.ServicePack))
            {
                missingParameter = Localization.Localize.GetString("servicePack");
                return false;
            }
            return true;
        }

        #endregion

	}
}
