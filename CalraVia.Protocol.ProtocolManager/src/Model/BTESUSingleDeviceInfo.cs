/*
 * Holds the settings for one device reached over FTP on top of SingleDeviceInfo: version strings,
 * USB ids, custom checks, and the users and passwords for each transfer. Plain properties can be
 * set freely, but the credentials and the host address have private setters and change only
 * through the Set methods. The constructor sets the port to 21 and CustomChecksParameters to an
 * empty dictionary rather than null.
 */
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

        /// <summary>
        /// Set only by SetCfgRestoreFiles.
        /// </summary>
        public string ExtraPassword { get; private set; }

        /// <summary>
        /// Set only by SetRNDISData.
        /// </summary>
        public string SubnetworkHostAddress { get; private set; }

        /// <summary>
        /// This property and those below are set together, only by SetPasswords, and stay null
        /// until it runs.
        /// </summary>
        public string ConfPwd { get; private set; }
        public string ServicePackPassword { get; private set; }
        public string FtpUserUploadCfg { get; private set; }
        public string FtpPwdUploadCfg { get; private set; }
        public string FtpUserDownloadCfg { get; private set; }
        public string FtpPwdDownloadCfg { get; private set; }
        public string FtpUserUpdateFw { get; private set; }
        public string FtpPwdUpdateFw { get; private set; }

        public BTESUSingleDeviceInfo()
        {
            FtpPort = 21;
            CustomChecksParameters = new Dictionary<string, string>();
        }

        public void SetCfgRestoreFiles(string cfgRestoreFolder, string extraPassword, string projectPassword, bool enabled)
        {
            ExtraPassword = extraPassword;
        }

        public void SetRNDISData(string subnetworkAddress, string subnetworkNetMask, string subnetworkHostAddress)
        {
            SubnetworkHostAddress = subnetworkHostAddress;
        }

        /// <summary>
        /// Parameters pair a user with a password for each operation; each stored value goes to the
        /// property of the matching name.
        /// </summary>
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
        }

        /// <summary>The tuning of the USB serial link: the network operations here do not use it.</summary>
        public void SetTuningParameters(int usbSerialTransferResultTimeoutFactor, int usbSerialDefaultReadTimeout,
            int usbSerialTxDelay, int retryDelayOnReboot, int rebootMinDelay,
            int serialOpenPortRetry, int serialOpenPortDelayOnRetry)
        {
        }
    }
}
