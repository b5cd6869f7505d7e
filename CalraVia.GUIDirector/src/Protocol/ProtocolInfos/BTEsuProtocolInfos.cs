/*
 * Holds the settings of a BTESU device as plain fields and pass-through properties, with no
 * validation or logic of its own. BTEsuManager reads an instance from
 * DeviceAttributes.ProtocolInformations and copies the values into a BTESUSingleDeviceInfo.
 * Version strings and USB ids are copied directly, and the other values go through grouped setter
 * calls: device codes, passwords and FTP accounts, and the timing and retry integers. The custom
 * check and subnetwork values reach the device info only through the static CreateSingleDeviceInfo
 * helper.
 */
using System.Collections.Generic;
using CalraVia.Protocol.ProtocolManager.Parameters;

namespace CalraVia.GUIDirector.Protocol.ProtocolInfos
{
    internal class BTEsuProtocolInfos : ProtocolInfos
    {
        internal SupportedProtocol SupportedProtocols;
        internal string DeviceCodeEthOpen;
        internal string DeviceCodeUSB;
        internal string DeviceID;
        internal string[] UsbVIdsPids;
        internal string WatershedVer;
        internal string Btesu2Ver;
        internal string RequestUploadVer;
        /// <summary>
        /// These integers go to SetTuningParameters in a different order from their declaration:
        /// RetryDelayOnReboot is passed before RebootMinDelay.
        /// </summary>
        internal int UsbSerialTransferResultTimeoutFactor;
        internal int UsbSerialDefaultReadTimeout;
        internal int UsbSerialTxDelay;
        internal int RebootMinDelay;
        internal int RetryDelayOnReboot;
        internal int SerialOpenPortRetry;
        internal int SerialOpenPortDelayOnRetry;
        internal string ConfPwd;
        internal string DefaultPwd;
        internal string ExtraPwd;
        internal string ServicePackPassword;
        internal string Ftp_user_uploadCfg;
        internal string Ftp_pwd_uploadCfg;
        internal string Ftp_user_downloadCfg;
        internal string Ftp_pwd_downloadCfg;
        internal string Ftp_user_updateFw;
        internal string Ftp_pwd_updateFw;
        internal string Ftp_user_ConfRecovery;
        internal string Ftp_pwd_ConfRecovery;
        internal string Ftp_user_UpdateRecovery;
        internal string Ftp_pwd_UpdateRecovery;

        private int _customCheck;
        /// <summary>
        /// A single value here; CreateSingleDeviceInfo wraps it in a one-element CustomChecks
        /// array.
        /// </summary>
        public int CustomCheck
        {
            get
            {
                return _customCheck;
            }
            set
            {
                _customCheck = value;
            }
        }        

        /// <summary>
        /// Stays "2" until a caller assigns another string.
        /// </summary>
        private string _btesuVerRequired = "2";
        public string BTESUVerRequired
        {
            get
            {
                return _btesuVerRequired;
            }
            set
            {
                _btesuVerRequired = value;
            }
        }

        /// <summary>
        /// Created empty with the object, so readers get an empty dictionary rather than null when
        /// no parameters are added.
        /// </summary>
        public Dictionary<string, string> CustomChecksParameters = new Dictionary<string, string>();

        private string _subnetworkAddress;
        /// <summary>
        /// Address, netmask and host address are kept as strings and passed unchanged to
        /// SetRNDISData.
        /// </summary>
        public string SubnetworkAddress
        {
            get
            {
                return _subnetworkAddress;
            }
            set
            {
                _subnetworkAddress = value;
            }
        }

        private string _subnetworkNetMask;
        public string SubnetworkNetMask
        {
            get
            {
                return _subnetworkNetMask;
            }
            set
            {
                _subnetworkNetMask = value;
            }
        }

        private string _subnetworkHostAddress;
        public string SubnetworkHostAddress
        {
            get
            {
                return _subnetworkHostAddress;
            }
            set
            {
                _subnetworkHostAddress = value;
            }
        }
    }
}
