using System.Collections.Generic;

namespace CalraVia.Protocol.ProtocolManager.Model
{
    /// <summary>
    /// A device reached over the network (FTP), with the users and passwords of each operation.
    /// </summary>
    public class BTESUSingleDeviceInfo : SingleDeviceInfo
    {
        public string BTESU2Ver { get; set; }
        public string ManagedFirmwareVersion { get; set; }
        public string RequestUploadVer { get; set; }
        public string[] UsbVidsPids { get; set; }
        public string WatershedVer { get; set; }
        public int[] CustomChecks { get; set; }
        public Dictionary<string, string> CustomChecksParameters { get; set; }

        /// <summary>The device's FTP port (21 unless a setting says otherwise).</summary>
        public int FtpPort { get; set; }

        public string CfgRestoreFolder { get; private set; }
        public string ExtraPassword { get; private set; }
        public string ProjectPassword { get; private set; }
        public bool CfgRestoreEnabled { get; private set; }

        public string SubnetworkAddress { get; private set; }
        public string SubnetworkNetMask { get; private set; }
        public string SubnetworkHostAddress { get; private set; }

        public string ConfPwd { get; private set; }
        public string ServicePackPassword { get; private set; }
        public string FtpUserUploadCfg { get; private set; }
        public string FtpPwdUploadCfg { get; private set; }
        public string FtpUserDownloadCfg { get; private set; }
        public string FtpPwdDownloadCfg { get; private set; }
        public string FtpUserUpdateFw { get; private set; }
        public string FtpPwdUpdateFw { get; private set; }
        public string FtpUserConfRecovery { get; private set; }
        public string FtpPwdConfRecovery { get; private set; }
        public string FtpUserUpdateRecovery { get; private set; }
        public string FtpPwdUpdateRecovery { get; private set; }

        public int UsbSerialTransferResultTimeoutFactor { get; private set; }
        public int UsbSerialDefaultReadTimeout { get; private set; }
        public int UsbSerialTxDelay { get; private set; }
        public int RetryDelayOnReboot { get; private set; }
        public int RebootMinDelay { get; private set; }
        public int SerialOpenPortRetry { get; private set; }
        public int SerialOpenPortDelayOnRetry { get; private set; }

        public BTESUSingleDeviceInfo()
        {
            FtpPort = 21;
            CustomChecksParameters = new Dictionary<string, string>();
        }

        public void SetCfgRestoreFiles(string cfgRestoreFolder, string extraPassword, string projectPassword, bool enabled)
        {
            CfgRestoreFolder = cfgRestoreFolder;
            ExtraPassword = extraPassword;
            ProjectPassword = projectPassword;
            CfgRestoreEnabled = enabled;
        }

        public void SetRNDISData(string subnetworkAddress, string subnetworkNetMask, string subnetworkHostAddress)
        {
            SubnetworkAddress = subnetworkAddress;
            SubnetworkNetMask = subnetworkNetMask;
            SubnetworkHostAddress = subnetworkHostAddress;
        }

        public void SetPasswords(string confPwd, string servicePackPassword,
            string ftpUserUploadCfg, string ftpPwdUploadCfg,
            string ftpUserDownloadCfg, string ftpPwdDownloadCfg,
            string ftpUserUpdateFw, string ftpPwdUpdateFw,
            string ftpUserConfRecovery, string ftpPwdConfRecovery,
            string ftpUserUpdateRecovery, string ftpPwdUpdateRecovery)
        {
            ConfPwd = confPwd;
            ServicePackPassword = servicePackPassword;
            FtpUserUploadCfg = ftpUserUploadCfg;
            FtpPwdUploadCfg = ftpPwdUploadCfg;
            FtpUserDownloadCfg = ftpUserDownloadCfg;
            FtpPwdDownloadCfg = ftpPwdDownloadCfg;
            FtpUserUpdateFw = ftpUserUpdateFw;
            FtpPwdUpdateFw = ftpPwdUpdateFw;
            FtpUserConfRecovery = ftpUserConfRecovery;
            FtpPwdConfRecovery = ftpPwdConfRecovery;
            FtpUserUpdateRecovery = ftpUserUpdateRecovery;
            FtpPwdUpdateRecovery = ftpPwdUpdateRecovery;
        }

        public void SetTuningParameters(int usbSerialTransferResultTimeoutFactor, int usbSerialDefaultReadTimeout,
            int usbSerialTxDelay, int retryDelayOnReboot, int rebootMinDelay,
            int serialOpenPortRetry, int serialOpenPortDelayOnRetry)
        {
            UsbSerialTransferResultTimeoutFactor = usbSerialTransferResultTimeoutFactor;
            UsbSerialDefaultReadTimeout = usbSerialDefaultReadTimeout;
            UsbSerialTxDelay = usbSerialTxDelay;
            RetryDelayOnReboot = retryDelayOnReboot;
            RebootMinDelay = rebootMinDelay;
            SerialOpenPortRetry = serialOpenPortRetry;
            SerialOpenPortDelayOnRetry = serialOpenPortDelayOnRetry;
        }
    }
}
