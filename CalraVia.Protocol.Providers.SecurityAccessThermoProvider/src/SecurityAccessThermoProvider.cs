using System;
using System.Linq;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Logging;
using CalraVia.Protocol.ServicePackManager;
using CalraVia.Protocol.ServicePackManager.Providers;
using System.Threading;
using System.IO;
using SecurityAccessThermoProject;
using CalraVia.Core;

namespace CalraVia.Protocol.Providers.SecurityAccessThermoProvider
{
    public partial class SecurityAccessThermoProvider
    {
        #region events

        public delegate bool OnAskingIfContinueToCaller(enuMsgId MsgId, string msg);
        public event OnAskingIfContinueToCaller AskingIfContinueToCaller;

        public delegate void OnLogging(Logger.LogLevelType logLevel, string msg);
        public event OnLogging Logging;

        public delegate void OnErrorMsgToCaller(enuMsgId MsgId, int Value, int MaxValue);
        public event OnErrorMsgToCaller ErrorMsgToCaller;

        #endregion

        #region members

        SecurityAccessThermoProject.MC3062xDRVClass DRV;
        MSCommLib.MSCommClass Comm;

        #endregion

        #region public methods

        public void testActiveXCall()
        {
            createContextForUpdate();

            if (Logging != null)
                this.Logging(Logger.LogLevelType.Debug, "testing ActiveX call ...");
            this.DRV.MyTest();
        }

        /// <summary>
        /// Update of the Firmware device
        /// </summary>
        /// <param name="zipFileFullPath">Pathname completo dello zip che contiene il firmware</param>
        /// <param name="zipPassword">Password dello zip che contiene il firmware</param>
        /// <param name="destinationFolder">
        /// Cartella sul PC dove estrarre i file dallo zip</param>
        /// <param name="canRemoveAndCreateDestFolder">
        /// Specifica se e' possibile
        /// cancellare e creare la cartella
        /// destinationFolder</param>
        /// <param name="theCOMPort">Specifica
        /// a quale Porta COM fare il detect del device</param>
        /// 
        /// <param name="alreadyInBootLoaderMode">
        /// Specifica se il device fisico
        /// e' gia' in modalita' BootLoader (ossia in attesa di 
        /// aggiornamento firmware) oppure e'
        /// necessario agire sull'interruttore
        /// switch-bus del device)</param>
        public void UpdateFirmware(
                ServicePackProvider spProvider,
                string zipFileFullPath,
                string zipPassword,
                string destinationFolder,
                bool canRemoveAndCreateDestFolder,
                string searchMotName,
            int theCOMPort,
            bool alreadyInBootLoaderMode)
        {
            try
            {
                // recupero il pathname del file su cui leggere ed inviare i dati
                // es. C:/MY_CUSTOMER_APP/firmware_files/2.1.1/F523.MOT
                string filePathnameToRead = ServicePackManager.ServicePackManager.GetFilePathname(
                     spProvider, zipFileFullPath, zipPassword, destinationFolder,
                     canRemoveAndCreateDestFolder, searchMotName);

                //
                // COntesto per la configurazione
                createContextForUpdate();

                openPort(theCOMPort, alreadyInBootLoaderMode);

                //
                // Imposto una configurazione che chiamero' InitComm, che
                // verificherà se e' possibile innescare procedura di aggiornamento
                // firmware. L'innesco avviene quando il bus sarà attraversato dall'impulso 
                // da me inviato e da me determinato.
                while (true)
                {
                    if (Logging != null)
                        this.Logging(Logger.LogLevelType.Info, "Initializing firmware update procedure ...");
                    bool resCommInit = this.DRV.InitComm();
                    if (resCommInit)
                        break;

                    if (alreadyInBootLoaderMode)
                        throw new BTException(10001,
                            "Can not initialize firmware update procedure in BootLoader mode");

                    if (!this.AskingIfContinueToCaller(enuMsgId.enuMsgId_2, "Press reset device button"))
                        throw new BTException(10001,
                            "Operation cancelled by user");
                } // fine while (retry)


                // verifico la validita' del prodotto
                if (Logging != null)
                    this.Logging(Logger.LogLevelType.Info, "Checking firmware protection ...");
                int[] ProdId;
                ProdId = new int[7] { 0, 0, 0, 0, 0, 0, 0 };
                Array args = ProdId.ToArray();
                if (!this.DRV.IdCheck(ref args))
                {
                    for (int j = 0; j < ProdId.Length; j++)
                        ProdId[j] = 255;
                    args = ProdId;
                    if (!this.DRV.IdCheck(ref args))
                        throw new BTException(10001,
                            "Checking firmware protection");
                }

                // imposto la baud rate di 57600 per l'aggiornamento
                if (Logging != null)
                    this.Logging(Logger.LogLevelType.Info, "Setting serial port parameters ...");
                if (!this.DRV.Set57600())
                    throw new BTException(10001,
                        "Setting serial port baud parameters");

                if (Logging != null)
                    this.Logging(Logger.LogLevelType.Info, "Sending firmware data ...");

                string nextDir = destinationFolder + Path.DirectorySeparatorChar + "..";
                if (Logging != null)
                    this.Logging(Logger.LogLevelType.Debug, "nextDir: " + nextDir);

                if (!this.DRV.DWNFRW(ref filePathnameToRead))
                    throw new BTException(10001,
                        "Sending firmware data");
                Thread.Sleep(1000);

                if (Logging != null)
                    this.Logging(Logger.LogLevelType.Info, "Closing communication port ...");
                this.DRV.ClosePort();
                if (Logging != null)
                    this.Logging(Logger.LogLevelType.Info, "Closed communication port.");

                if (Logging != null)
                    this.Logging(Logger.LogLevelType.Info, "Firmware update procedure terminated.");
            }
            catch (Exception ex)
            {
                if (this.Logging != null)
                    this.Logging(Logger.LogLevelType.Error, ex.Message);

                if (!alreadyInBootLoaderMode)
                    // ora mi aspetto di trovarmi in condizione di attesa di estrazione di cavo
                    this.AskingIfContinueToCaller(enuMsgId.enuMsgId_3, "Extract cable from device ...");

                if (this.DRV != null)
                    this.DRV.ClosePort();
                if (this.Logging != null)
                    this.Logging(Logger.LogLevelType.Debug, "Closed communication port.");

                if (this.Logging != null)
                    this.Logging(Logger.LogLevelType.Error, ex.Message);

                if (alreadyInBootLoaderMode)
                    throw ex;
                else
                {
                    //
                    // Comunico l'errore al chiamante che dovra' appunto visualizzare 
                    // degli appositi messaggi
                    this.AskingIfContinueToCaller(enuMsgId.enuMsgId_0, ex.Message);
                }
            }
            finally
            {
                if (this.DRV != null)
                    this.DRV.Comm = null;
                this.DRV = null;
                if (this.Comm != null && this.Comm.PortOpen)
                {
                    if (this.Logging != null)
                        this.Logging(Logger.LogLevelType.Debug, "Closed communication port.");
                    this.Comm.RTSEnable = true;
                    this.Comm.PortOpen = false;
                }
            }
        }

        #endregion

        #region private methods

        private void DRV_Notify(ref enuMsgId MsgId, ref int Value, ref int MaxValue)
        {
            if (this.ErrorMsgToCaller != null)
                this.ErrorMsgToCaller(MsgId, Value, MaxValue);
        }

        private void DRV_OnInsLog(string msg)
        {
            if (this.Logging != null)
                this.Logging(Logger.LogLevelType.Debug, msg);
        }

        private void openPort(int whichCOMPort, bool alreadyInBootLoaderMode)
        {
            if (this.Logging != null)
                this.Logging(Logger.LogLevelType.Debug,
                    "Opening port COM" + whichCOMPort + " alreadyInBootLoaderMode ? " + alreadyInBootLoaderMode);
            // apro la porta seriale
            if (this.DRV.OpenPort(ref whichCOMPort))
            {
                if (alreadyInBootLoaderMode)
                    return;

                //
                // Chiamo in causa un msgbox per invitare l'utente ad applicare
                // o a non applicare i settaggi per il BootLoader
                if (!this.AskingIfContinueToCaller(
                    enuMsgId.enuMsgId_2, 
                    "Force BootLoader mode setting OFF, resetting device and go on"))
                    throw new BTException(10001,
                        "Operation cancelled by user");
            }
            else
                throw new BTException(10001,
                    "Selected port COM" + whichCOMPort + " not opened");
        }

        #endregion

    }
}
