/*
 * Runs a firmware update in bootloader mode over a serial port through the driver object DRV, and
 * reports progress to the caller through three events. UpdateFirmware finds the firmware file from
 * a service pack, prepares the driver context and opens the port. It then runs an identity check,
 * switches the baud rate, downloads the data, runs two follow-up steps over the port and logs the
 * version values read back. For the ICOMMPASS provider it first needs exactly one resource file
 * and one application file in the destination folder, found by DirGetOneFile. DRV and Comm are
 * shared fields, and UpdateFirmware clears DRV on every exit, so each run depends on
 * createContextForUpdate to set it up again.
 */
#region "Imports"

using System;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Logging;
using CommStudio;
using System.IO;
using System.Threading;
using CalraVia.Protocol.ServicePackManager.Providers;
using CalraVia.Protocol.ServicePackManager;
#endregion

namespace CalraVia.Protocol.Providers.AccessProvider {
      public partial class AccessProvider {

        /// <summary>
        /// Raised only when UpdateFirmware fails and the device was not already in bootloader mode;
        /// the returned bool is not read here.
        /// </summary>
        public delegate bool OnAskingIfContinueToCaller(AccessProject.enuMsgId MsgId, string msg);
        public event OnAskingIfContinueToCaller AskingIfContinueToCaller;

        /// <summary>
        /// Every raise in this class first checks for null, so the update runs the same with or
        /// without a handler attached.
        /// </summary>
        public delegate void OnLogging(Logger.LogLevelType logLevel, string msg);
        public event OnLogging Logging;

        /// <summary>
        /// Raised only from DRV_Notify, which passes MsgId, Value and MaxValue on unchanged.
        /// </summary>
        public delegate void OnErrorMsgToCaller(AccessProject.enuMsgId MsgId, int Value, int MaxValue);
        public event OnErrorMsgToCaller ErrorMsgToCaller;

        /// <summary>
        /// File type codes for DWNFRW; both branches of UpdateFirmware pass glcTypeFileF8 (2).
        /// </summary>
        private enum glcTypeFile
        {
            glcTypeFileFC = 1,
            glcTypeFileF8 = 2
        }
        
        /// <summary>
        /// Set to null in UpdateFirmware's finally block, so it holds nothing usable between runs
        /// until createContextForUpdate is called again.
        /// </summary>
        AccessProject.MC3062xDRVClass DRV;
        /// <summary>
        /// If this port is still open when UpdateFirmware exits, the finally block sets RTSEnable
        /// to true and then closes it.
        /// </summary>
        CommStudio.SaxCommClass Comm;

		/// <summary>
		/// The ref parameters are read only, and a handler's changes to the event arguments never
		/// reach the caller of this method.
		/// </summary>
		private void DRV_Notify(ref AccessProject.enuMsgId MsgId, ref int Value, ref int MaxValue)
        {
            if (this.ErrorMsgToCaller != null)
                this.ErrorMsgToCaller(MsgId, Value, MaxValue);
        }
		
		/// <summary>
		/// Forwards every message at trace level, whatever its content.
		/// </summary>
		private void DRV_OnInsLog(string msg)
        {
            if (Logging != null)
                this.Logging(Logger.LogLevelType.LEVEL_TRACE, msg);
        }


        /// <summary>
        /// Execute firmware update procedure in "bootloader" mode
        /// </summary>
        /// <param name="spProvider">today only icompass provider</param>
        /// <param name="zipFileFullPath">if not empty it will extract all content</param>
        /// <param name="zipPassword">when manifest file is encrypted this must be set</param>
        /// <param name="destinationFolder">when extracting zip it could be empty, otherwise it contains the full path of folder which contains all data</param>
        public void UpdateFirmware(ServicePackProvider spProvider, string zipFileFullPath, string zipPassword, string destinationFolder, bool canRemoveAndCreateDestFolder, string searchMotName, int theCOMPort, bool alreadyInBootLoaderMode)
        {
            // Any failure in these steps is logged as fatal and then rethrown, and the finally
            // block releases the driver and port on both success and failure.
            try
            {

                // The returned .mot path is the file that DWNFRW later downloads and that
                // GetFileType receives for ICOMMPASS.
                string motFullFilename = ServicePackManager.ServicePackManager.GetFilePathname(spProvider, zipFileFullPath, zipPassword, destinationFolder, canRemoveAndCreateDestFolder, searchMotName);

                // Must come before the next line, which dereferences DRV.
                createContextForUpdate();

                // theCOMPort is passed by ref, so the error text shows the port number as it
                // stands after the call.
                if (!DRV.OpenPortWithRTSEnable(ref theCOMPort))
                    throw new BTException(BTException.glcErrInvalDevConfigParam,
                                          "Selected port COM" + theCOMPort + " not opened");

                if (spProvider == ServicePackProvider.ICOMMPASS)
                {
                    if (this.Logging != null)
                        Logging(Logger.LogLevelType.LEVEL_TRACE, "Searching pattern files into " + destinationFolder);
                    
                    // DirGetOneFile throws unless exactly one file matches, so a missing or
                    // duplicate resource or application file stops the update here.
                    string fileRES = this.DirGetOneFile(destinationFolder, "348000RES*.mot");
                    string fileAPP = this.DirGetOneFile(destinationFolder, "348000VGK*.mot");
                    string etxErrMsg = String.Empty;
                    
                    // On failure the driver may fill etxErrMsg; if it stays empty, the exception
                    // text is just " getfiletype".
                    if (!this.DRV.GetFileType(ref motFullFilename, ref destinationFolder, ref fileRES, ref fileAPP, ref etxErrMsg))
                        throw new BTException(BTException.glcErrString, etxErrMsg + " getfiletype");
                }

                if (this.Logging != null)
                    Logging(Logger.LogLevelType.LEVEL_TRACE, "Opening port COM" + theCOMPort + " alreadyInBootLoaderMode ? " + alreadyInBootLoaderMode);
                
                if (!this.DRV.OpenPort(ref theCOMPort))
                    throw new BTException(BTException.glcErrInvalDevConfigParam,
                                          "Selected port COM" + theCOMPort + " not opened");

                Thread.Sleep(1000);

                if (!this.DRV.InitComm())
                    throw new BTException(BTException.glcErrInvalDevConfigParam,
                                          "Can not initialize firmware update procedure in BootLoader mode");

                if (this.Logging != null)
                    this.Logging(Logger.LogLevelType.LEVEL_DEBUG,
                                 "Checking firmware protection ...IDCHECK=0");

                // The first identity check sends 0; only if it fails is it retried with 255. For
                // example, if the check with 0 fails and the check with 255 succeeds, the update
                // goes on, and only two failures throw.
                int ParValue = 0;
                if (!this.DRV.IdCheck(ref ParValue))
                {
                    if (this.Logging != null)
                        this.Logging(Logger.LogLevelType.LEVEL_DEBUG,
                                     "Checking firmware protection ...IDCHECK=FF");

                    ParValue = 255;
                    if (!this.DRV.IdCheck(ref ParValue))
                    {
                        throw new BTException(BTException.glcErrInvalDevConfigParam,
                                              "Device communication problem checking firmware protection");
                    }
                }

                if (this.Logging != null)
                    this.Logging(Logger.LogLevelType.LEVEL_DEBUG,
                                 "Setting serial port baud parameters ...");

                // The baud change comes after the identity check and before any firmware data is
                // sent.
                if (!this.DRV.Set57600())
                    throw new BTException(BTException.glcErrInvalDevConfigParam,
                                          "Setting serial port baud parameters");

                
                if (this.Logging != null)
                    this.Logging(Logger.LogLevelType.LEVEL_DEBUG,
                                 "Sending firmware data ...");

                // Only the two flags differ by provider: ICOMMPASS sets both to true, and every
                // other provider leaves both false.
                int TypeFile   = (int)glcTypeFile.glcTypeFileF8;
                bool TwoFile   = false;
                bool UpdateRES = false;

                if (spProvider == ServicePackProvider.ICOMMPASS)
                {
                    TwoFile = true;
                    UpdateRES = true;
                    
                    // Appends the parent-folder step, so a folder "X" becomes "X\.." on Windows;
                    // the driver gets it through NextDirToChange before DWNFRW.
                    string nextDir = destinationFolder + Path.DirectorySeparatorChar + "..";
                    if (this.Logging != null)
                        this.Logging(Logger.LogLevelType.LEVEL_TRACE,
                                     "nextDir: " + nextDir);
                    this.DRV.NextDirToChange = nextDir;

                    if (!this.DRV.DWNFRW(ref motFullFilename, ref TypeFile, ref TwoFile, ref UpdateRES) )
                        throw new BTException(BTException.glcErrInvalDevConfigParam, "Sending firmware data");
                }
                else // DIVA
                {
                    string nextDir = destinationFolder + Path.DirectorySeparatorChar + "..";
                    if (this.Logging != null) this.Logging(Logger.LogLevelType.LEVEL_TRACE, "nextDir: " + nextDir);
                    DRV.NextDirToChange = nextDir;

                    if (!DRV.DWNFRW(ref motFullFilename, ref TypeFile, ref TwoFile, ref UpdateRES))
                        throw new BTException(BTException.glcErrInvalDevConfigParam,
                                              "Sending firmware data");
                    }

                Thread.Sleep(1000);

                if (this.Logging != null)
                    this.Logging(Logger.LogLevelType.LEVEL_DEBUG,
                                 "Closing communication port ...");

                // The port is closed before the follow-up steps, which take theCOMPort themselves
                // rather than using the open port.
                DRV.ClosePort();
                
                if (this.Logging != null)
                    this.Logging(Logger.LogLevelType.LEVEL_DEBUG,
                                 "Closed communication port.");

                Thread.Sleep(100);
                
                if (this.Logging != null)
                    this.Logging(Logger.LogLevelType.LEVEL_DEBUG,
                                 "Updating data ...");

                
                // etxError is shared by UpdADDCentrale and ValidateNewVerVigik, and whatever text
                // the failing call leaves in it goes into the exception.
                string etxError = string.Empty;
                if (!DRV.UpdADDCentrale(ref theCOMPort, ref etxError))
                {
                    throw new BTException(BTException.glcErrString, "Updating data error " + etxError);
                }
                if (this.Logging != null)
                    this.Logging(Logger.LogLevelType.LEVEL_DEBUG,
                                 "Updating vigik ...");

                if (!DRV.ValidateNewVerVigik(ref theCOMPort, ref etxError))
                {
                    throw new BTException(BTException.glcErrString, "Updating vigik error " + etxError);
                }


                // The four version strings are filled by ref and only logged; a value the driver
                // leaves unset logs as empty.
                string verFirmware = string.Empty;
                string hwVer = string.Empty;
                string picVer = string.Empty;
                string vigik = string.Empty;

                DRV.GetVersionCentrValues(ref verFirmware, ref hwVer, ref picVer, ref vigik);
                if (this.Logging != null)
                    this.Logging(Logger.LogLevelType.LEVEL_DEBUG,
                                 "Firmware version: "+verFirmware + " hw: " + hwVer + " pic: " + picVer + " vigik: " + vigik);

                if (this.Logging != null)
                    this.Logging(Logger.LogLevelType.LEVEL_DEBUG,
                                 "Firmware update procedure terminated.");
            }
            catch (System.Exception e)
            {
                if (this.Logging != null)
                    this.Logging(Logger.LogLevelType.LEVEL_FATAL, e.Message);

                // The cable prompt appears only for a normal-mode start; a run that began in
                // bootloader mode skips it.
                if (alreadyInBootLoaderMode==false && this.AskingIfContinueToCaller != null) this.AskingIfContinueToCaller(AccessProject.enuMsgId.AFK_MsgWarning, "Extract cable from device ...");
                throw e;
            }
            finally
            {
                // Detaches the port object from the driver before dropping the reference, so the
                // next run starts from createContextForUpdate.
                if (DRV != null)
                {
                    DRV.COMM = null;
                }

                DRV = null;

                // Covers a port left open by a failure partway through, since the success path
                // closes it through DRV.ClosePort.
                if ( (Comm != null) && (Comm.PortOpen == true) )
                {
                    if (this.Logging != null)
                        this.Logging(Logger.LogLevelType.LEVEL_TRACE,
                                     "Closed communication port.");

                    Comm.RTSEnable = true;
                    Comm.PortOpen  = false;
                }
            }
		}
		
		/// <summary>
		/// Searches only the top level of destinationFolder; zero matches or two matches, such as
		/// two "348000RES*.mot" files, throw instead of picking one.
		/// </summary>
		private string DirGetOneFile(string destinationFolder, string pattern)
		{
            string[] files = Directory.GetFiles(destinationFolder, pattern, SearchOption.TopDirectoryOnly);

            if (files.Length != 1)
                throw new BTException("Expected a file with pattern " + pattern);
            
            if (this.Logging != null)
                this.Logging(Logger.LogLevelType.LEVEL_DEBUG, pattern+": found " + files[0]);

            return files[0];
		}
	}
}
