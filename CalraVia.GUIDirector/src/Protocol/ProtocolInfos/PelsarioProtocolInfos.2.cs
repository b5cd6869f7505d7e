/*
 * Settings of a PELSARIO device, read by PelsarioManager into a PELSARIOSingleDeviceInfo. Of these
 * fields, only the supported protocols, USB device code, device id, first USB id entry, service
 * pack password and configuration password are copied there. The first UsbVIdsPids entry must hold
 * a vendor and a product id separated by a semicolon.
 */
using CalraVia.Protocol.ProtocolManager.Parameters;

namespace CalraVia.GUIDirector.Protocol.ProtocolInfos
{
    class PELSARIOProtocolInfos : ProtocolInfos
    {
        internal SupportedProtocol SupportedProtocols;
        internal string DeviceCodeEthOpen;
        internal string DeviceCodeUSB;
        internal string DeviceID;
        internal string[] UsbVIdsPids;
        internal string WatershedVer;
        internal string Btesu2Ver;
        internal string RequestUploadVer;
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
    }
}
