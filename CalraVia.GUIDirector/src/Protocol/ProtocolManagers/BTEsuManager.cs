/*
 * Adapts BTESU devices to IProtocolManager and prepares the device description and files that
 * BTESU transfers use. Monitoring, printing and reading live values are not offered: those methods
 * throw a localized BTException or return null, and no session or protocol instance is kept. The
 * real work is in the static helpers. CreateSingleDeviceInfo and CreateMultiDeviceInfo turn
 * BTEsuProtocolInfos into a BTESUSingleDeviceInfo. CreateConfZip packs the project file from a
 * list of files to send into conf.zip. ManageUploadResult, together with ManageConfZip, turns the
 * received files of an operation into a folder holding project.xml.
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
using CalraVia.GUIMasterCommon;
using CalraVia.Protocol.ProtocolManager;
using CalraVia.Protocol.ProtocolManager.Model;
using CalraVia.Protocol.ProtocolManager.Parameters;
using CalraVia.Protocol.ProtocolManager.Providers;
using System.IO;

namespace CalraVia.GUIDirector.Protocol.ProtocolManagers
{
    internal class BTEsuManager : ProtocolManagerBase, IProtocolManager
    {
        #region IProtocolManager Members

        /// <summary>
        /// Only stores the attributes and time zone; unlike ModbusManager, nothing is built or
        /// opened here.
        /// </summary>
        internal BTEsuManager(DeviceAttributes deviceAttributes, string timeZone)
        {
            DeviceAttributes = deviceAttributes;
            TimeZone = timeZone;
        }

        /// <summary>
        /// ret starts at -1 only to supply the enum type to Enum.Parse, which then parses the
        /// decimal text of val. For val 3, the string "3" becomes (SupportedProtocol)3, and a
        /// numeric string is accepted even when no named member has that value.
        /// </summary>
        public static SupportedProtocol ParseSupportedProtocols(int val)
        {
            SupportedProtocol ret = (SupportedProtocol)(-1);
            ret = (SupportedProtocol)SupportedProtocol.Parse(ret.GetType(), val.ToString());
            return ret;
        }

        public void Dispose()
        {
            //no specific disposition needed
        }

        public void RecreateProtocolInstance()
        {
            //the operations run through ProtocolHelperMultiConfigurator's protocol manager: nothing to recreate
        }

        public void StartMonitoring()
        {
            // Callers must expect this exception; the localized message names the operation and
            // the protocol.
            throw new BTException(Localize.GetString("err.NotImplementedOperationForProtocol", "Start Monitoring", "BTEsu"));
        }

        public void StopMonitoring()
        {
            throw new BTException(Localize.GetString("err.NotImplementedOperationForProtocol", "Stop Monitoring", "BTEsu"));
        }

        public object GetDataForControl(object obj)
        {
            //no values are read from the device while the project is edited
            return null;
        }

        public string PrintToFile()
        {
            throw new BTException(Localize.GetString("err.NotImplementedOperationForProtocol", "Print To File", "BTEsu"));
        }

        public void CloseSession()
        {
            //no session stays open between operations
        }

        public void ActivateLogging(bool active)
        {
            // Writes a global level that PelsarioManager also writes: the current LogManager level
            // when active, otherwise 0.
            GlobalProperties.BtESUlog = active ? LogManager.GetLogLevel() : 0;
        }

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

        #endregion

        #region static Helpers

        /// <summary>
        /// Builds the description of one BTESU device from deviceAttributes without touching
        /// AppHelper.Mdev. Compared with CreateMultiDeviceInfo, it also fills custom checks and
        /// RNDIS subnetwork data, and it takes restore files from
        /// deviceAttributes.CfgRestoreFolder. ProtocolInformations must be a BTEsuProtocolInfos:
        /// with the as cast, any other type gives null, and the first member read throws
        /// NullReferenceException.
        /// </summary>
        internal static BTESUSingleDeviceInfo CreateSingleDeviceInfo(DeviceAttributes deviceAttributes)
        {
            BTEsuProtocolInfos protocolInformations = deviceAttributes.ProtocolInformations as BTEsuProtocolInfos;
            BTESUSingleDeviceInfo singleDev = new BTESUSingleDeviceInfo
                                                  {
                                                      BTESU2Ver = protocolInformations.Btesu2Ver,
                                                      ManagedFirmwareVersion = protocolInformations.ManagedFirmwareVersion,
                                                      RequestUploadVer = protocolInformations.RequestUploadVer,
                                                      UsbVidsPids = protocolInformations.UsbVIdsPids,                                        
                                                      WatershedVer = protocolInformations.WatershedVer
                                                  };
            singleDev.CustomChecks = new[] { protocolInformations.CustomCheck };
            singleDev.CustomChecksParameters = protocolInformations.CustomChecksParameters;
            // The same extra password string is passed to ExtraFileManager.GetExtraContent in
            // CreateConfZip; the project password and the true flag go along unchanged.
            singleDev.SetCfgRestoreFiles(deviceAttributes.CfgRestoreFolder, "<EXTRA_PASSWORD>", AppAttributes.ProjectPassword, true);
            singleDev.SetDeviceCodes(protocolInformations.DeviceCodeEthOpen, protocolInformations.DeviceCodeUSB, protocolInformations.DeviceID);
            singleDev.SetRNDISData(protocolInformations.SubnetworkAddress, protocolInformations.SubnetworkNetMask, protocolInformations.SubnetworkHostAddress);
            singleDev.SetPasswords(protocolInformations.ConfPwd,
                                   protocolInformations.ServicePackPassword,
                                   protocolInformations.Ftp_user_uploadCfg,
                                   protocolInformations.Ftp_pwd_uploadCfg,
                                   protocolInformations.Ftp_user_downloadCfg,
                                   protocolInformations.Ftp_pwd_downloadCfg,
                                   protocolInformations.Ftp_user_updateFw,
                                   protocolInformations.Ftp_pwd_updateFw,
                                    protocolInformations.Ftp_user_ConfRecovery,
                                   protocolInformations.Ftp_pwd_ConfRecovery,
                                   protocolInformations.Ftp_user_UpdateRecovery,
                                   protocolInformations.Ftp_pwd_UpdateRecovery);
            // The argument order follows SetTuningParameters, with the retry delay on reboot ahead
            // of the minimum reboot delay.
            singleDev.SetTuningParameters(
                                   protocolInformations.UsbSerialTransferResultTimeoutFactor,
                                   protocolInformations.UsbSerialDefaultReadTimeout,
                                   protocolInformations.UsbSerialTxDelay,
                                   protocolInformations.RetryDelayOnReboot,
                                   protocolInformations.RebootMinDelay,
                                   protocolInformations.SerialOpenPortRetry,
                                   protocolInformations.SerialOpenPortDelayOnRetry);
            return singleDev;
        }

        /// <summary>
        /// Only Operations[0] is read. A non-configuration file keeps its file name and overwrites
        /// any file of that name in tmpFolder. A configuration archive is converted by
        /// ManageConfZip and saved as project.xml, so if two configuration files are received, the
        /// later one wins.
        /// </summary>
        internal static void ManageUploadResult(BTESUSingleDeviceInfo btesuSingleDeviceInfo, string tmpFolder, DeviceAttributes deviceAttributes)
        {
            //Since at the present time all fileListRx must be saved inside 
            //a particular folder, we copy all files and eventually we modify the conf file
            foreach (BTFileInfo fileInfo in btesuSingleDeviceInfo.Operations[0].FileListRx)
            {
                if (fileInfo.FileType != BTFileInfo.BTFileType.ConfigurationType)
                {
                    string fileName = Path.GetFileName(fileInfo.FullPath);
                    string destFile = Path.Combine(tmpFolder, fileName);
                    File.Copy(fileInfo.FullPath, destFile, true);
                }
                else if (fileInfo.FileType == BTFileInfo.BTFileType.ConfigurationType)
                {
                    XmlDocument prj;
                    // For a configuration file, ManageConfZip either returns true or throws, so
                    // prj is set whenever Save runs.
                    ManageConfZip(fileInfo, out prj, deviceAttributes);
                    prj.Save(Path.Combine(tmpFolder, "project.xml"));
                }
                //Saving prj inside this folder.
            }
        }

        /// <summary>
        /// Turns a configuration archive into a project document; a non-configuration file returns
        /// false with prj null. Otherwise the archive is unpacked into a fresh temp folder. If the
        /// device folder has a conf-to-project converter file, conf.xml is run through it; if not,
        /// conf.xml is loaded as it is. Every failure surfaces as BTException: empty converter
        /// output throws one directly, and any other exception is replaced by one with the same
        /// localized message.
        /// </summary>
        internal static bool ManageConfZip(BTFileInfo conf, out XmlDocument prj, DeviceAttributes deviceAttributes)
        {
            prj = null;
            if (conf.FileType != BTFileInfo.BTFileType.ConfigurationType) return false;

            string tmpFolder = null;
            // Draws new names until one is non-empty and not an existing folder, so the folder
            // deleted in finally was not present when chosen.
            while (string.IsNullOrEmpty(tmpFolder) || Directory.Exists(tmpFolder))
                tmpFolder = AppFolderManager.CreateMyTempFolderName();

            try
            {
                BTUtil.CreateFolder(tmpFolder);
                // Uses the same fixed archive password as the Zip call in CreateConfZip.
                BTUtil.Unzip(conf.FullPath, "calravia", tmpFolder, string.Empty, false);
                //Here we need to convert xml conf to xml prj
                string confXml = Path.Combine(tmpFolder, "conf.xml");

                string conf2prjPath = Path.Combine(deviceAttributes.DeviceFolder, deviceAttributes.Conf2PrjFileName);
                // Without a converter file in the device folder, conf.xml itself is returned as
                // the project.
                if (!File.Exists(conf2prjPath))
                {
                    prj = new XmlDocument();
                    prj.Load(confXml);
                    return true;
                }
                Converter conv = new Converter();
                conv.Init(confXml, conf2prjPath, Localize.ApplicationResourceManager);
                List<BTFileInfo> output = conv.Convert();

                prj = new XmlDocument();
                // Only the first converter output is loaded; any further outputs are ignored.
                if (output.Count != 0)
                {
                    prj.Load(output[0].FullPath);
                    return true;
                }

                throw new BTException(Localize.GetString("err.UnableConvertConf2Prj"));
            }
            catch (Exception ex)
            {
                // Rethrowing keeps the specific BTException message, such as the one thrown just
                // above for empty output.
                if (ex is BTException)
                    throw ex;
                throw new BTException(Localize.GetString("err.UnableConvertConf2Prj"));
            }
            finally
            {
                // Runs on success, on return and on exception; the document is already loaded into
                // memory by then, so prj stays usable after the folder is gone.
                BTUtil.SafeDeleteDirectory(tmpFolder);
            }
        }

        /// <summary>
        /// Replaces the project file in fileListTx with conf.zip in newFileListTx. The project file
        /// is the entry whose extra info directory equals ProjectXmlDir; if several match, the last
        /// one is taken. False is returned when there is none, or when extracting it yields no
        /// project.xml; newFileListTx then holds only the other files. The project is converted
        /// with the device's project-to-conf file if present, or copied as it is, then zipped into
        /// outputFolder. The temp folder is removed in finally, while conf.zip stays.
        /// </summary>
        internal static bool CreateConfZip(List<BTFileInfo> fileListTx, DeviceAttributes deviceAttributes, string outputFolder, out List<BTFileInfo> newFileListTx)
        {
            bool result;
            string tempDir = AppFolderManager.CreateMyTempFolderName();
            string project = Path.Combine(tempDir, "project.xml");
            string conf = Path.Combine(tempDir, "conf.xml");
            string confZip = Path.Combine(outputFolder, "conf.zip");
            try
            {
                Directory.CreateDirectory(tempDir);
                newFileListTx = new List<BTFileInfo>();
                BTFileInfo projectXmlCandidate = null;
                foreach (BTFileInfo fileInfo in fileListTx)
                {
                    if (fileInfo.ExtraXmlInfo.Dir.Equals(deviceAttributes.ExtraFilesWithRules.ProjectXmlDir))
                        projectXmlCandidate = fileInfo;
                    else newFileListTx.Add(fileInfo);
                }

                if (projectXmlCandidate == null) 
                    return false;

                // Extraction is expected to write project.xml into tempDir, which is checked right
                // below.
                ExtraFileManager.GetExtraContent(projectXmlCandidate, tempDir, "<EXTRA_PASSWORD>");

                if (!File.Exists(project)) 
                    return false;

                string prj2confPath = Path.Combine(deviceAttributes.DeviceFolder, deviceAttributes.Prj2ConfFileName);
                if (File.Exists(prj2confPath)) 
                {
                    Converter conv = new Converter();
                    conv.Init(project, prj2confPath, Localize.ApplicationResourceManager);
                    List<BTFileInfo> output = conv.Convert();
                    File.Copy(output[0].FullPath, conf);
                }
                else File.Copy(project, conf);
                // Only conf.xml goes into the archive; project.xml in the same folder is left out.
                BTUtil.Zip(confZip, "calravia", tempDir, "conf.xml");
                BTFileInfo result2 = new BTFileInfo(confZip, "calravia");
                result2.CreateExtraXMLFileInfo();
                newFileListTx.Add(result2);
                result = true;
            }
            finally
            {
                BTUtil.SafeDeleteDirectory(tempDir);
            }
            return result;
        }

        /// <summary>
        /// Sets AppHelper.Mdev to a new BTESU description with one device and the protocols allowed
        /// by the settings. Unlike CreateSingleDeviceInfo, it takes restore files from the IniTes
        /// application folder and sets neither custom checks nor RNDIS data.
        /// </summary>
        public void CreateMultiDeviceInfo()
        {
            MultiDeviceInfo mdev = new MultiDeviceInfo {ManagedProtocolProvider = ManagedProtocolProvider.BTESU};
            BTEsuProtocolInfos protocolInformations = DeviceAttributes.ProtocolInformations as BTEsuProtocolInfos;
            mdev.DefaultAllowedProtocols = protocolInformations.SupportedProtocols;
            //Check Mdev creation
            BTESUSingleDeviceInfo singleDev = new BTESUSingleDeviceInfo
                                                  {
                                                      BTESU2Ver = protocolInformations.Btesu2Ver,
                                                      ManagedFirmwareVersion = protocolInformations.ManagedFirmwareVersion,
                                                      RequestUploadVer = protocolInformations.RequestUploadVer,
                                                      UsbVidsPids = protocolInformations.UsbVIdsPids,
                                                      WatershedVer = protocolInformations.WatershedVer
                                                  };
            singleDev.SetCfgRestoreFiles(AppFolderManager.GetFolder(FolderTypes.IniTes), "<EXTRA_PASSWORD>", AppAttributes.ProjectPassword, true);
            singleDev.SetDeviceCodes(protocolInformations.DeviceCodeEthOpen, protocolInformations.DeviceCodeUSB, protocolInformations.DeviceID);
            singleDev.SetPasswords(protocolInformations.ConfPwd,
                                   protocolInformations.ServicePackPassword,
                                   protocolInformations.Ftp_user_uploadCfg,
                                   protocolInformations.Ftp_pwd_uploadCfg,
                                   protocolInformations.Ftp_user_downloadCfg,
                                   protocolInformations.Ftp_pwd_downloadCfg,
                                   protocolInformations.Ftp_user_updateFw,
                                   protocolInformations.Ftp_pwd_updateFw,
                                    protocolInformations.Ftp_user_ConfRecovery,
                                   protocolInformations.Ftp_pwd_ConfRecovery,
                                   protocolInformations.Ftp_user_UpdateRecovery,
                                   protocolInformations.Ftp_pwd_UpdateRecovery);
            singleDev.SetTuningParameters(
                                   protocolInformations.UsbSerialTransferResultTimeoutFactor,
                                   protocolInformations.UsbSerialDefaultReadTimeout,
                                   protocolInformations.UsbSerialTxDelay,
                                   protocolInformations.RetryDelayOnReboot,
                                   protocolInformations.RebootMinDelay,
                                   protocolInformations.SerialOpenPortRetry,
                                   protocolInformations.SerialOpenPortDelayOnRetry);
            mdev.AddDevice(singleDev);
            // Replaces whatever description was stored before, including one set by another
            // protocol manager.
            AppHelper.Mdev = mdev;
        }

        #endregion
    }
}
