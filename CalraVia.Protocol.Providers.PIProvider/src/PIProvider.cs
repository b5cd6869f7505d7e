/*
 * Runs a firmware download to a PIC-based device over a serial port through the low-level
 * WrapperClass. UpdateFirmware first reads the device type, brand, boot mode, baud rate, ini file
 * name and two stop flags from an XML parameter file, and configures the wrapper with them. It
 * then prepares the service pack, finds the single .HEX file, and calls the wrapper's preset, dump
 * and download steps in that order; any step returning false ends the update with a BTException.
 * The wrapper's log, notify and ask-to-continue events are relayed to the caller's Logging,
 * ErrorMsgToCaller and AskingIfContinueToCaller events, and ForceTerminationByAbort reaches the
 * wrapper without an instance.
 */
using System;
using CalraVia.Core;
using System.IO;
using PIProviderLowLevel;
using CalraVia.Protocol.ServicePackManager;
using CalraVia.Protocol.ServicePackManager.Providers;
using CalraVia.Core.Utils;
using System.Threading;
using CalraVia.Core.Logging;
using CalraVia.Core.Exceptions;
using MSCommLib;
using System.Runtime.CompilerServices;

namespace CalraVia.Protocol.Providers.PIProvider
{
    public class PIProvider
    {
        /// <summary>
        /// Chooses how the device is put into boot loader mode before the download; it is read from
        /// device/PIProviderPICBootModeType, and Undefined (-1) is rejected.
        /// </summary>
        public enum PICBootModeType
        {
            Undefined = -1,
            SendDollaroE0CR = 1,
            Send_CMD_START_END_PROG_0008 = 2
        }

        /// <summary>
        /// Passed as an int to InitClassWrapper; Undefined is only the fallback used when the XML
        /// key is absent, which UpdateFirmware treats as an error.
        /// </summary>
        public enum ARTType
        {
            Undefined = -1,
            TiAxoluteStation = 1,
            TiAxoluteDisplay = 2,
            TiPolyxStation = 3,
            L4561N = 4,
        }

        /// <summary>
        /// Passed as an int to InitClassWrapper together with the ARTType; Undefined marks a
        /// missing device/PIProviderBrandType key.
        /// </summary>
        public enum BrandType
        {
            Undefined = -1,
            CALRAVIA = 1,
            CALBERIX = 2,
        }

        #region callback
        public delegate void OnLogging(Logger.LogLevelType logLevel, string msg);
        /// <summary>
        /// Backing delegate for Logging; it is null when nobody has subscribed, so each call site
        /// checks it before invoking.
        /// </summary>
        private OnLogging OnLoggingToCaller;
        public event OnLogging Logging
        {
            // Synchronized makes add and remove lock the instance, so concurrent subscriptions
            // cannot overwrite each other's combined delegate.
            [MethodImpl(MethodImplOptions.Synchronized)]add { OnLoggingToCaller += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]remove { OnLoggingToCaller -= value; }
        }

        /// <summary>
        /// Carries a message id with a value and its maximum, relayed unchanged from the wrapper's
        /// Notify event.
        /// </summary>
        public delegate void OnErrorMsgToCaller(enuMsgId MsgId, int Value, int MaxValue);
        private OnErrorMsgToCaller OnErrorMsgToCallerToCaller;
        public event OnErrorMsgToCaller ErrorMsgToCaller
        {
            [MethodImpl(MethodImplOptions.Synchronized)]add { OnErrorMsgToCallerToCaller += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]remove { OnErrorMsgToCallerToCaller -= value; }
        }

        /// <summary>
        /// The handler's return value decides the outcome: true lets the wrapper continue, false
        /// makes wc_AskIfContinueExMsgBox throw BTException 10018.
        /// </summary>
        public delegate bool OnAskingIfContinueToCaller(enuMsgId MsgId, string msg);
        private OnAskingIfContinueToCaller OnAskingIfContinueToCallerToCaller;
        public event OnAskingIfContinueToCaller AskingIfContinueToCaller
        {
            [MethodImpl(MethodImplOptions.Synchronized)]add { OnAskingIfContinueToCallerToCaller += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]remove { OnAskingIfContinueToCallerToCaller -= value; }
        }
        #endregion

        /// <summary>
        /// Mandatory XML keys must all be present, otherwise BTException names the missing key and
        /// the XML path; only ServicePackProvider.FileSystem is handled, any other provider throws
        /// NotImplementedException after the service pack call has run.
        /// </summary>
        public void UpdateFirmware(ServicePackProvider spProvider,
            string zipFileFullPath,
            string zipPassword,
            string destinationFolder,
            bool canRemoveAndCreateDestFolder,
            string xmlParameterPath,
            int _logLevelSetByCaller,
            int theCOMPort,
            bool alreadyInBootLoaderMode)
        {
            try
            {
                WrapperClass wc = new WrapperClass();

                #region xml parameters
                XmlPropertiesFileParser xmlParams = ContextCommon.LoadXML(xmlParameterPath, "XMLParameterPath");

                // GetIntProperty returns -1 when the key is missing, which the check below turns
                // into an error; a number matching no enum member passes and is cast as it is.
                int iARTType = xmlParams.GetIntProperty("device/PIProviderARTType", (int)ARTType.Undefined);
                if (iARTType == (int)ARTType.Undefined)
                    throw new BTException("device/PIProviderARTType MUST BE defined into " + xmlParameterPath);
                ARTType theARTType = (ARTType)iARTType;
                if (OnLoggingToCaller != null)
                    OnLoggingToCaller(CalraVia.Core.Logging.Logger.LogLevelType.INFO, "ARTType is " + theARTType);

                int iBrandType = xmlParams.GetIntProperty("device/PIProviderBrandType", (int)BrandType.Undefined);
                if (iBrandType == (int)BrandType.Undefined)
                    throw new BTException("device/PIProviderBrandType MUST BE defined into " + xmlParameterPath);
                BrandType theBrandType = (BrandType)iBrandType;
                if (OnLoggingToCaller != null)
                    OnLoggingToCaller(CalraVia.Core.Logging.Logger.LogLevelType.INFO, "BrandType is " + theBrandType);

                int iPICBootModeType = xmlParams.GetIntProperty("device/PIProviderPICBootModeType", (int)PICBootModeType.Undefined);
                if (iPICBootModeType == (int)PICBootModeType.Undefined)
                    throw new BTException("device/PIProviderPICBootModeType MUST BE defined into " + xmlParameterPath);
                PICBootModeType thePICBootModeType = (PICBootModeType)iPICBootModeType;
                if (OnLoggingToCaller != null)
                    OnLoggingToCaller(CalraVia.Core.Logging.Logger.LogLevelType.INFO, "PICBootModeType is " + thePICBootModeType);

                // Kept as a string and passed unchanged to InitClassWrapper.
                string APP_ConfPIC_COMBaudRate = ContextCommon.GetPropertyMandatory(xmlParams, "device/PIProviderProtPI_OpenPortCOMBaudRate");
                if (OnLoggingToCaller != null)
                    OnLoggingToCaller(CalraVia.Core.Logging.Logger.LogLevelType.INFO, "COMBaudRate is " + APP_ConfPIC_COMBaudRate);

                FileInfo xmlParamFileInfo = new FileInfo(xmlParameterPath);
                // The ini name is resolved against the XML file's own folder: parameters in
                // dir/device.xml with name prot.ini give dir/prot.ini.
                string PROT_CONF_Path = xmlParamFileInfo.DirectoryName + Path.DirectorySeparatorChar + ContextCommon.GetPropertyMandatory(xmlParams, "device/PIProviderCfgIniFileName");
                if (OnLoggingToCaller != null)
                    OnLoggingToCaller(CalraVia.Core.Logging.Logger.LogLevelType.INFO, "cfginipath is " + PROT_CONF_Path);

                // Both flags are mandatory; they are converted to bool here and later handed by
                // ref to FireCmdDWNWrapper.
                bool cfg_StopAfterDisconnectPIC = XmlPropertiesFileParser.GetBoolPropertyValue(ContextCommon.GetPropertyMandatory(xmlParams, "device/PIProviderStopAfterDisconnectPIC"));
                bool cfg_StopIfMsgDeviceNotReady = XmlPropertiesFileParser.GetBoolPropertyValue(ContextCommon.GetPropertyMandatory(xmlParams, "device/PIProviderStopIfMsgDeviceNotReady"));

                wc.GlcDeviceNameProperty = ContextCommon.GetPropertyMandatory(xmlParams, "device/PIProviderPICDeviceName");
                wc.GlcDeviceCodeProperty = ContextCommon.GetPropertyMandatory(xmlParams, "device/PIProviderPICDeviceCode");

                #region elements not manageable by the xml
                wc.GlNOCheckProperty = true;
                // Hello's result seeds strAppPath, which the wrapper calls below take by ref;
                // after a failed call the code uses its content as the error text.
                string strAppPath = wc.Hello();
                #endregion

                #endregion

                if (OnLoggingToCaller != null)
                    OnLoggingToCaller(Logger.LogLevelType.DEBUG, "initializing wrapper class ...");
                // Must succeed before handlers are attached and before PresetPicWrapper runs; a
                // false result throws with the text left in strAppPath.
                if (wc.InitClassWrapper((int)theARTType, (int)theBrandType, APP_ConfPIC_COMBaudRate, false, destinationFolder, PROT_CONF_Path, ref strAppPath) == false)
                    throw new BTException(strAppPath);
                if (OnLoggingToCaller != null)
                    OnLoggingToCaller(Logger.LogLevelType.DEBUG, "registering handler ...");
                // Attached only after initialization, so events raised during InitClassWrapper do
                // not reach these handlers.
                wc.OnInsLog += new WrapperClass.OnInsLogEventHandler(wc_OnInsLog);
                wc.Notify += new WrapperClass.NotifyEventHandler(wc_Notify);
                wc.AskIfContinueExMsgBox += new WrapperClass.AskIfContinueExMsgBoxEventHandler(wc_AskIfContinueExMsgBox);

                wc.AlreadyInBootLoaderModeProperty = alreadyInBootLoaderMode;

                #region logging?
                // The initial true covers any level the switch does not list: VERBOSE and DEBUG
                // keep wrapper logging on, while INFO, WARNING and ERROR turn it off.
                wc.GlLoggingProperty = true;
                switch ((Logger.LogLevelType)_logLevelSetByCaller)
                {
                    case Logger.LogLevelType.VERBOSE:
                    case Logger.LogLevelType.DEBUG:
                        wc.GlLoggingProperty = true;
                        break;
                    case Logger.LogLevelType.WARNING:
                    case Logger.LogLevelType.ERROR:
                    case Logger.LogLevelType.INFO:
                        wc.GlLoggingProperty = false;
                        break;
                }
                #endregion

                // With this flag set, both the NoFRW and NoFPGA flags are cleared.
                wc.GlPIC9600Property = true;
                if (wc.GlPIC9600Property)
                {
                    wc.GlNoFRWProperty = false;
                    wc.GlNoFPGAProperty = false;
                }

                #region searching signed.hex
                // Called with the zip path, password and destination folder before that folder is
                // searched; for FileSystem its returned path is replaced by the search result.
                string theHexFile = ServicePackManager.ServicePackManager.GetFilePathname(spProvider, zipFileFullPath, zipPassword, destinationFolder, canRemoveAndCreateDestFolder, null);
                if (spProvider == ServicePackProvider.FileSystem)
                {
                    if (OnLoggingToCaller != null)
                        OnLoggingToCaller(Logger.LogLevelType.DEBUG, "Searching HEX files into " + destinationFolder);
                    theHexFile = DirGetOneFile(destinationFolder, "*.HEX");
                }
                else
                    throw new NotImplementedException("which servicePackProvider for .hex?");
                #endregion

                if (OnLoggingToCaller != null)
                    OnLoggingToCaller(Logger.LogLevelType.INFO, "Calling PresetPicWrapper on port COM" + theCOMPort);
                // theCOMPort goes by ref, so whatever value the wrapper leaves there is the port
                // later used by setBootModeDollaroE0CR and FireCmdDWNWrapper.
                if (wc.PresetPicWrapper(ref theCOMPort, ref strAppPath) == false)
                    throw new BTException("Cannot initialize procedure PresetPic: " + strAppPath);

                if (OnLoggingToCaller != null)
                    OnLoggingToCaller(Logger.LogLevelType.INFO, "Calling MakeSingleDumpWrapper on file " + theHexFile);
                // theHexFile is passed by ref like the other wrapper arguments; on a false result
                // ResetDataWrapper runs before the exception leaves.
                if (wc.MakeSingleDumpWrapper(ref theHexFile, ref strAppPath) == false)
                {
                    //annulla il download
                    wc.ResetDataWrapper();
                    throw new BTException("Cannot initialize procedure MakeSingleDump: " + strAppPath);
                }

                #region download
                if (OnLoggingToCaller != null)
                    OnLoggingToCaller(Logger.LogLevelType.INFO, "Initializing firmware update procedure ...");

                // Stays false for SendDollaroE0CR and any unlisted value; only
                // Send_CMD_START_END_PROG_0008 sets it, passing it to FireCmdDWNWrapper instead of
                // writing bytes to the port here.
                bool forceBootLoader = false;
                switch (thePICBootModeType)
                {
                    case PICBootModeType.SendDollaroE0CR:
                        // Opens and closes the port itself and returns only after its waits, so
                        // the port is closed again before FireCmdDWNWrapper is called.
                        setBootModeDollaroE0CR(theCOMPort);
                        break;
                    case PICBootModeType.Send_CMD_START_END_PROG_0008:
                        forceBootLoader = true;
                        break;
                }

                // Failure here carries error code 10021, unlike the earlier steps.
                if (wc.FireCmdDWNWrapper(ref theCOMPort, ref cfg_StopIfMsgDeviceNotReady, ref cfg_StopAfterDisconnectPIC, ref forceBootLoader, ref strAppPath) == false)
                    throw new BTException(10021, "Cannot download firmware: " + strAppPath);
                #endregion
            }
            catch (Exception e)
            {
                // Every exception, from the XML checks to the download, is logged at ERROR and
                // then rethrown to the caller.
                if (OnLoggingToCaller != null)
                    OnLoggingToCaller(Logger.LogLevelType.ERROR, e.Message);
                throw e;
            }
        }

        /// <summary>
        /// Opens the port at 9600 baud, no parity, 8 data bits and 1 stop bit in binary mode,
        /// writes a fixed four-byte sequence, waits 200 ms before closing, then a further second
        /// before returning.
        /// </summary>
        private void setBootModeDollaroE0CR(int theCOMPort)
        {
            MSCommClass pic24comWrapper = new MSCommClass();
            // DTR is raised for the whole time the port is open.
            pic24comWrapper.DTREnable = true;
            pic24comWrapper.InputMode = InputModeConstants.comInputModeBinary;
            pic24comWrapper.Settings = "9600,N,8,1";
            pic24comWrapper.CommPort = (short)theCOMPort; //"$E0\r 24 45 30 0d"
            pic24comWrapper.PortOpen = true;
            if (OnLoggingToCaller != null)
                OnLoggingToCaller(Logger.LogLevelType.INFO, "TX: 24 45 30 0d ...");
            pic24comWrapper.Output = new byte[] { 0X24, 0x45, 0x30, 0x0d };
            System.Threading.Thread.Sleep(200);
            pic24comWrapper.PortOpen = false;
            System.Threading.Thread.Sleep(1000);
        }

        #region pic callbacks
        /// <summary>
        /// When the wrapper reports it is already in boot loader mode no question is asked and
        /// BTException 10018 is thrown with the message id and text; otherwise a true answer
        /// returns and false throws 10018 as a user abort.
        /// </summary>
        private void wc_AskIfContinueExMsgBox(bool alreadyInBootLoaderMode, enuMsgId MsgId, string msg)
        {
            if (alreadyInBootLoaderMode)
                throw new BTException(10018, MsgId + " " + msg);
            if (OnAskingIfContinueToCallerToCaller(MsgId, msg))
                return;
            throw new BTException(10018, "Operation aborted by user");
        }

        /// <summary>
        /// Forwards progress straight to ErrorMsgToCaller subscribers; the notification is dropped
        /// when there are none.
        /// </summary>
        private void wc_Notify(enuMsgId MsgId, int Value, int MaxValue)
        {
            if (OnErrorMsgToCallerToCaller != null)
                OnErrorMsgToCallerToCaller(MsgId, Value, MaxValue);
        }

        /// <summary>
        /// LogLevelInfo true maps to INFO and false to DEBUG.
        /// </summary>
        private void wc_OnInsLog(string msg, bool LogLevelInfo)
        {
            if (OnLoggingToCaller != null)
                OnLoggingToCaller(LogLevelInfo == true ? Logger.LogLevelType.INFO : Logger.LogLevelType.DEBUG, msg);
        }
        #endregion

        /// <summary>
        /// Static, so it needs no PIProvider instance and can be called from any thread, including
        /// while UpdateFirmware is running.
        /// </summary>
        public static void ForceTerminationByAbort()
        {
            PIProviderLowLevel.WrapperClass.ForceAbort();
        }

        /// <summary>
        /// Searches only the top folder and demands exactly one match: none or two .HEX files both
        /// throw BTException.
        /// </summary>
        private string DirGetOneFile(string destinationFolder, string pattern)
        {
            string[] fileList = Directory.GetFiles(destinationFolder, pattern, SearchOption.TopDirectoryOnly);
            if (fileList.Length != 1)
                throw new BTException("Expected a file with pattern " + pattern);
            if (OnLoggingToCaller != null)
                OnLoggingToCaller(Logger.LogLevelType.INFO, pattern + ": found " + fileList[0]);
            return fileList[0];
        }
    }
}
