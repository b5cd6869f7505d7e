using System;
using System.Text;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using Nit.Pelsario.Comm.Core;
using Nit.Pelsario.Comm.SessionManager;
using Nit.Pelsario.Comm.Command;
using Nit.Pelsario.Comm.CommandManager;

namespace Nit.Pelsario.UploadLib
{
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [ComSourceInterfaces(typeof(IUploadHelperEvents))]
    [Guid("67136F97-586F-454c-B6B0-A6156938E4B9")]
    public class Uploader
    {
        /// <summary>
        /// Delegato per l'accesso all'evento, che viene generato dalla classe
        /// </summary>
        /// <param name="error">L'eventuale errore.</param>
        /// <param name="additional">Messaggio aggiuntivo.</param>
        /// <param name="responseSession">Eventuali risposte ricevute durante l'invio dei dati.</param>
        [Guid("4FB1E907-24DC-48cf-B2CB-8802778EF673")]
        public delegate void OnUploadResultEventHandler(UploadError error, String additional, Session responseSession);

        /// <summary>
        /// Enumerato sugli errore dell'helper
        /// </summary>
        [Guid("230F550D-614D-4894-B87D-7F6F93742167")]
        public enum UploadError : int
        {
            /// <summary>
            /// Nessun errore
            /// </summary>
            None = 0,
            /// <summary>
            /// Errore sulla Go2Config
            /// </summary>
            Go2Config_Error = 1,
            /// <summary>
            /// Errore sulla EndOfConfig
            /// </summary>
            EndOfConfig_Error = 2,
            /// <summary>
            /// Errore su durante l'Upload di nuovi dati.
            /// </summary>
            Upload_Error = 3,
            /// <summary>
            /// Errore sulla sessione.
            /// </summary>
            Session_Error = 4
        }

        /// <summary>
        /// Enumerato sulla politica di upload. Ogni politica ha un comportamento differente.
        /// </summary>
        [Guid("8D8E0189-90B2-4dbe-AAC6-34AF6A8CB30C")]
        public enum UploadPolitic : int
        {
            /// <summary>
            /// Invio tramite la stessa ask con specifici campi relativi al comando di modifica che verranno cambiati ogni volta.
            /// La stessa classe provvederà a correggere i campi esistenti per effetturare l'update.
            /// Estende bulk direct command.
            /// </summary>
            UploadPunctual = 0,
            /// <summary>
            /// Invio mediante una ask che viene modifica sequenziale al seguito. Questo invio fa parte di un echo Sequence.
            /// La politica stessa non effettua la terminazione della sequenza la quale sarà responsabilità diretta del comando stesso.
            /// Estende bulk echo sequence.
            /// </summary>
            UploadNext = 1,
            /// <summary>
            /// Invio mediante una ask che modifica un contatore all'interno del comando. In questo modo l'update viene gestito con
            /// identificativo a numero sequenziale sempre crescente.
            /// </summary>
            UploadCounter = 2
        }

        /// <summary>
        /// La sessione da cui partire.
        /// </summary>
        public Comm.SessionManager.Session Response_Session
        {
            set { response_session = value; }
            get { return response_session; }
        }

        // evento con prototipo parametrico
        [DispId(2)]
        /// <summary>
        /// Evento generato quando l'upload è terminato ( anche con errori )
        /// </summary>
        /// <param name="error">L'eventuale errore.</param>
        /// <param name="additional">Messaggio aggiuntivo.</param>
        /// <param name="responseSession">Eventuali risposte ricevute durante l'invio dei dati.</param>
        public event OnUploadResultEventHandler OnUploadResult;

        /// <summary>
        /// Implementazione dei metodi di comunicazione
        /// </summary>
        [ComVisible(false)]
        Comm.Core.Core core = null;
        /// <summary>
        /// Il controller della sessione
        /// </summary>
        [ComVisible(false)]
        Comm.SessionManager.SessionController sc = null;
        /// <summary>
        /// L'helper per analizzare la sessione ricevuta.
        /// </summary>
        [ComVisible(false)]
        Comm.SessionManager.SessionHelper sh = null;
        /// <summary>
        /// La sessione corrente.
        /// </summary>
        [ComVisible(false)]
        Comm.SessionManager.Session session = null;
        /// <summary>
        /// La sessione contenente la risposta.
        /// </summary>
        [ComVisible(false)]
        Comm.SessionManager.Session response_session = null;
        /// <summary>
        /// Coda delle ask da inviare
        /// </summary>
        [ComVisible(false)]
        Queue<IMessage> askMessageQueue = null;
        /// <summary>
        /// Coda delle response da ricevere
        /// </summary>
        [ComVisible(false)]
        Queue<IMessage> responseMessageQueue = null;
        /// <summary>
        /// Coda delle politiche da eseguire
        /// </summary>
        [ComVisible(false)]
        Queue<UploadPolitic> uploadPoliticQueue = null;
        /// <summary>
        ///  Sezione dove effettuare upload.
        /// </summary>
        [ComVisible(false)]
        private byte[] id_section;
        /// <summary>
        /// Response che ci si aspetta di dover trovare così da verificare se avvenuto bene l'upload
        /// </summary>
        [ComVisible(false)]
        private IMessage expected_response;
        /// <summary>
        /// Salva il valore info all'inizio dell'upload nel caso di politica counter e next
        /// </summary>
        [ComVisible(false)]
        private byte[] start_info_value;
        /// <summary>
        /// Salva l'ultima ask che è stata inviata ( per poter gestire counter e next )
        /// </summary>
        [ComVisible(false)]
        private IMessage current_ask;

        /// <summary>
        /// Serve a capire se stiamo chiudendo in sicurezza dopo un errore di sessione o di altro che avrebbero bloccato l'obbligatorio ritorno di endofconfig.
        /// </summary>
        [ComVisible(false)]
        private bool safety_close;

        /// <summary>
        /// Usato con la politica counter per gestire il counter interno dell'info field
        /// </summary>
        private int internalCounter = 0;

        /// <summary>
        /// Costruttore di default.
        /// </summary>
        public Uploader()
        { }

        /// <summary>
        /// Costruttore con cui specificare la sezione dove fare l'upload.
        /// </summary>
        /// <param name="sectionId">L'id della sezione dove fare upload.</param>
        /// <param name="coreObj">L'oggetto core per la comunicazione.</param>
        public Uploader(byte[] sectionId, ref Comm.Core.Core coreObj)
        {
            this.id_section = sectionId;
			this.core = coreObj;

            String strsectionID = String.Format("{0}", Uploader.BytesToString(sectionId, 1));
            Nit.CalraVia.Common.Logger.Log.WriteMessage("CalraVia.PelsaRio.UploadLib.dll", "Init", "Input Parameters");
            Nit.CalraVia.Common.Logger.Log.WriteMessage("CalraVia.PelsaRio.UploadLib.dll", "Init", "ID of section: " + strsectionID);
           Init();
        }

        /// <summary>
        /// Aggiunge una politica di invio di una una determinata configurazione. Il comando ask può essere ricavato a run time dal CommandManager
        /// controller o deve essere un comando appositamente costruito nel caso dell'invio da linea secca.
        /// </summary>
        /// <param name="ask">Il nome del messaggio da inviare.</param>
        /// <param name="startValue">Il valore di start iniziale per la politica counter e next.</param>
        /// <param name="response">Il nome del messaggio di response.</param>
        /// <param name="uploadPolitic">La politica di upload da seguire.</param>
        public void AddUploadCommand(String ask, Byte[] startValue, String response, UploadPolitic uploadPolitic)
        {
            IMessage askMessage = null;
            IMessage responseMessage = null;

            Boolean isContainsID = CommandController.CommandsList.ContainsKey(ask);
            if (isContainsID)
            {
                askMessage = CommandController.CommandsList[ask].Clone();

            }
            if (askMessage != null)
            {
                if (askMessage.FieldINFO != null)
                    askMessage.FieldINFO = startValue;
            }
            else
            {
                Nit.CalraVia.Common.Logger.Log.WriteMessage("CalraVia.PelsaRio.UploadLib.dll", "Error", "Invalid ask command key. message name: " + ask);
                throw new Exception("Invalid ask command key. message name: " + ask);
            }


            responseMessage = null;
            Boolean isContainsIDResp = CommandController.CommandsList.ContainsKey(response);

            if (isContainsIDResp )
            {
                responseMessage = CommandController.CommandsList[response].Clone();
            }
            else
            {


                // E' un risposta soft quindi devo cercarla tramite la tabella soft che utilizza la firma.
                Byte nilFirstResponse = 0x7F;
                String sAsk = nilFirstResponse.ToString();
				for(int i = 0; i < askMessage.FieldFC.Length;i++)
				{
					sAsk += askMessage.FieldFC[i].ToString();
				}

                Boolean isContainsIDRespSoft = CommandController.CommandsListSoft.ContainsKey(sAsk);
                if (isContainsIDRespSoft)
                {
                    responseMessage = ((IMessage)CommandController.CommandsListSoft[sAsk]).Clone();
                }
                else
                {
                    Nit.CalraVia.Common.Logger.Log.WriteMessage("CalraVia.PelsaRio.UploadLib.dll", "Write", "Invalid response command key. message name: " + response);
                    throw new Exception("Invalid response command for the ask command key. message name: " + response);
                }
            }

            AddUploadCommand(askMessage, responseMessage, uploadPolitic);
        }

        /// <summary>
        /// Aggiunge una politica di invio di una determinata configurazione.
        /// </summary>
        /// <param name="askCommand">Il comando ask specifico per il dispositivo di cui andare a modificare i dati.</param>
        /// <param name="responseCommand">Il comando response che dovrò essere ricevuto.</param>
        /// <param name="uploadPolitic">La politica di upload da seguire.</param>
        public void AddUploadCommand(IMessage askCommand, IMessage responseCommand, UploadPolitic uploadPolitic)
        {
            if (askCommand != null && responseCommand != null)
            {
                askMessageQueue.Enqueue(askCommand);
                responseMessageQueue.Enqueue(responseCommand);
                uploadPoliticQueue.Enqueue(uploadPolitic);
            }
            else
                throw new Exception("Invalid structure of upload command.");
        }

        /// <summary>
        /// Aggiunge un array di comandi e relative politiche insieme a risposte corrispondenti da aspettare dalla centrale. 
        /// </summary>
        /// <param name="askCommands">Un array di comandi da inviare alla centrale.</param>
        /// <param name="responseCommands">Un array di comandi da attendere in risposta.</param>
        /// <param name="uploadPolitics">Array delle politiche da utilizzare.</param>
        public void AddUploadCommands(IMessage[] askCommands, IMessage[] responseCommands, UploadPolitic[] uploadPolitics)
        {
            for (int i = 0; i < uploadPolitics.Length; i++)
                AddUploadCommand(askCommands[i], responseCommands[i], uploadPolitics[i]);
        }

        /// <summary>
        /// Effettua l'invio di tutti comandi inseriti.
        /// </summary>
        public void Execute()
        {
            if (askMessageQueue != null && responseMessageQueue != null && uploadPoliticQueue != null && askMessageQueue.Count > 0)
            {

                IMessage ask = askMessageQueue.Dequeue();
                IMessage response = responseMessageQueue.Dequeue();
                UploadPolitic uploadPolitic = uploadPoliticQueue.Dequeue();

                switch (uploadPolitic)
                {
                    case UploadPolitic.UploadPunctual:
                        UploadPunctualInternal(ask, response);
                        break;
                    case UploadPolitic.UploadCounter:
                        this.current_ask = ask;
                        this.expected_response = response;
                        this.start_info_value = ask.FieldINFO;
                        this.internalCounter = 0;
                        UploadCounterInternal(ask, response);
                        break;
                    case UploadPolitic.UploadNext:
                        this.current_ask = ask;
                        this.expected_response = response;
                        this.start_info_value = ask.FieldINFO;
                        UploadNextInternal(ask, response);
                        break;
                }
            }
            else
                throw new Exception("Add at least one command to upload.");
        }

        /// <summary>
        /// Init dell'od. Serve più che altro per mettere in sicurezza alcune variabili.
        /// </summary>
        [ComVisible(false)]
        private void Init()
        {
            try
            {
                askMessageQueue = new Queue<IMessage>();
                responseMessageQueue = new Queue<IMessage>();
                uploadPoliticQueue = new Queue<UploadPolitic>();
                safety_close = false;

                this.response_session = new Comm.SessionManager.Session(String.Empty);
                sc = new SessionController();
                session = sc.CreateSession(String.Empty);
                session.AddCommand(new ExecuteGo2Cfg(), SessionItem.DirectionType.Write);
                session.AddCommand(new ExecuteGo2CfgEx(this.id_section), SessionItem.DirectionType.Write);
            }
            catch (Exception e)
            {
                if (OnUploadResult != null)
                    OnUploadResult(UploadError.Go2Config_Error, e.Message, null);
            }
        }

        /// <summary>
        /// Chiude le sessioni di programmazione abilitare l'utilizzo della centrale.
        /// </summary>
        [ComVisible(false)]
        private void Close()
        {

            try
            {

                sc = new SessionController();
                session = sc.CreateSession(String.Empty);
                if (!safety_close)
                {
                    sc.OnSessionError += new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
                    sc.OnSessionResult += new SessionController.OnSessionResultEventHandler(sc_OnCloseSessionResult);
                }
                else
                    safety_close = false;

                // Devo mandare un end of config di troppo così centrale rispetta check finale di chiusura sempre.
                // in quanto potrebbe venirci date lettere di ack con invalid_length ( la centrale manda queste invalid_length quando
                // non riconosce l'ultimo comando che arriva teminati oppure se quest'ultimi non vengono mandati ).
                // In caso di errori.
                session.AddCommand(new ExecuteEndOfCfgEx(this.id_section), SessionItem.DirectionType.Write);
                session.AddCommand(new ExecuteEndOfCfg(), SessionItem.DirectionType.Write);

                sc.Execute(session);
            }
            catch (Exception e)
            {
                if (OnUploadResult != null)
                    OnUploadResult(UploadError.EndOfConfig_Error, e.Message, null);
            }

        }

        /// <summary>
        /// Notifico la fine della chiusura.
        /// </summary>
        /// <param name="sessionResult">La sessione ritornata.</param>
        private void sc_OnCloseSessionResult(Session sessionResult)
        {
            sc.OnSessionError -= new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
            sc.OnSessionResult -= new SessionController.OnSessionResultEventHandler(sc_OnCloseSessionResult);
            sc.Close(session);



            if (sessionResult.ExecuteOk)
            {

                if (sc != null)
                {

                    sc.Close(session);
                    session = null;
                    sc = null;
                }

                if (OnUploadResult != null)
                    OnUploadResult(UploadError.None, "Upload end ok.", response_session);

            }
            else
            {
                if (OnUploadResult != null)
                    OnUploadResult(UploadError.EndOfConfig_Error, "Error closing upload.", response_session);
            }
        }

        /// <summary>
        /// Recuperiamo l'eventuale errore di sessione e notifico.
        /// </summary>
        /// <param name="error"></param>
        [ComVisible(false)]
        private void sc_OnSessionError(Comm.Core.Core.Error error)
        {
            sc.OnSessionError -= new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
            sc.OnSessionResult -= new SessionController.OnSessionResultEventHandler(sc_OnCloseSessionResult);
            sc.Close(session);
            if (OnUploadResult != null)
            {
                OnUploadResult(UploadError.Session_Error, error.ToString(), null);
                safety_close = true;
                Close();
            }
        }

        /// <summary>
        /// Effettuo l'upload internamente in quanto uso ask e response dall'esterno costruite a piacimento di chi chiama la libreria..
        /// </summary>
        /// <param name="ask">La ask da ifviare.</param>
        /// <param name="response">Lo specifico comando di risposta che si aspetta.</param>
        private void UploadInternal(IMessage ask, IMessage response)
        {
            try
            {
                session.AddCommand(ask, SessionItem.DirectionType.Write, true);
                session.AddCommand(response, SessionItem.DirectionType.Read, true);


                sc.Execute(session);

            }
            catch (Exception e)
            {
                if (OnUploadResult != null)
                    OnUploadResult(UploadError.Upload_Error, e.Message, null);
                Close();
            }
        }

        /// <summary>
        /// Effettuo l'invio tramite politica UploadPunctual.
        /// </summary>
        /// <param name="ask">Il comando da inviare.</param>
        /// <param name="response">La risposta che mi aspetto.</param>
        private void UploadPunctualInternal(IMessage ask, IMessage response)
        {
            this.session.Name = "UploadPunctualSession";

            sc.OnSessionError += new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
            sc.OnSessionResult += new SessionController.OnSessionResultEventHandler(sc_OnUploadPunctualSessionResult);

            UploadInternal(ask, response);
        }

        /// <summary>
        /// Gestisce la fine dell'upload in politica Punctual. Se non ho già raggiunto il numero dei comandi da inviare chiamo nuovamente l'upload.
        /// </summary>
        /// <param name="sessionResult">La sessione di upload.</param>
        private void sc_OnUploadPunctualSessionResult(Session sessionResult)
        {
            sc.OnSessionError -= new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
            sc.OnSessionResult -= new SessionController.OnSessionResultEventHandler(sc_OnUploadPunctualSessionResult);
            sc.Close(session);
            if (sessionResult.ExecuteOk)
            {

                sh = new SessionHelper();
                SessionItem[] ssi = sh.GetSessionItem(sessionResult);

                if (ssi != null)
                {
                    foreach (SessionItem si in ssi)
                    {
                        this.response_session.AddCommand(si.Message, si.Direction);
                    }
                }

                if (askMessageQueue.Count > 0)
                {

                    IMessage ask = askMessageQueue.Dequeue();
                    IMessage response = responseMessageQueue.Dequeue();
                    UploadPolitic uploadPolitic = uploadPoliticQueue.Dequeue();


                    switch (uploadPolitic)
                    {

                        case UploadPolitic.UploadPunctual:
                            sc = new SessionController();
                            this.session = sc.CreateSession(String.Empty);
                            UploadPunctualInternal(ask, response);
                            break;
                        case UploadPolitic.UploadCounter:
                            this.current_ask = ask;
                            this.expected_response = response;
                            this.start_info_value = ask.FieldINFO;
                            sc = new SessionController();
                            this.session = sc.CreateSession(String.Empty);
                            this.internalCounter = 0;
                            UploadCounterInternal(ask, response);
                            break;
                        case UploadPolitic.UploadNext:
                            this.current_ask = ask;
                            this.expected_response = response;
                            this.start_info_value = ask.FieldINFO;
                            sc = new SessionController();
                            this.session = sc.CreateSession(String.Empty);
                            UploadNextInternal(ask, response);
                            break;
                    }

                }
                else
                {
                    Close();
                }


            }
            else
            {
                if (OnUploadResult != null)
                    OnUploadResult(UploadError.Upload_Error, "Error uploading with puncual politics.", null);
                safety_close = true;
                Close();
            }

        }

        /// <summary>
        /// Effettuo l'invio tramite politica UploadCounter.
        /// </summary>
        /// <param name="ask">Il comando da inviare.</param>
        /// <param name="response">La risposta che mi aspetto.</param>
        private void UploadCounterInternal(IMessage ask, IMessage response)
        {
            this.session.Name = "UploadCounterSession";

            sc.OnSessionError += new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
            sc.OnSessionResult += new SessionController.OnSessionResultEventHandler(sc_OnUploadCounterSessionResult);

            UploadInternal(ask, response);
        }



        /// <summary>
        /// Gestisce la fine dell'upload in politica Counter. Se non ho già raggiunto il numero dei comandi da inviare chiamo nuovamente l'upload.
        /// </summary>
        /// <param name="sessionResult">La sessione di upload.</param>
        private void sc_OnUploadCounterSessionResult(Session sessionResult)
        {
            sc.OnSessionError -= new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
            sc.OnSessionResult -= new SessionController.OnSessionResultEventHandler(sc_OnUploadCounterSessionResult);
            sc.Close(session);
            if (sessionResult.ExecuteOk)
            {

                sh = new SessionHelper();
                SessionItem[] ssi = sh.GetSessionItem(sessionResult);

                if (ssi != null)
                {
                    foreach (SessionItem si in ssi)
                    {
                        this.response_session.AddCommand(si.Message, si.Direction);
                    }
                }


                byte[] tempStartValue = new Byte[start_info_value.Length];
                Array.Copy(start_info_value, tempStartValue, start_info_value.Length);
                Byte[] tempStartValue16 = new Byte[2];

                if (tempStartValue.Length < 2)
                {
                    tempStartValue16[0] = tempStartValue[0];
                    tempStartValue16[1] = 0;
                }
                else
                {
                    tempStartValue16[0] = tempStartValue[1];
                    tempStartValue16[1] = tempStartValue[0];
                }

                int valueint = BitConverter.ToInt16(tempStartValue16, 0);
                internalCounter++;
                valueint += internalCounter;

                if (tempStartValue.Length < 2)
                {
                    tempStartValue[0] = (byte)valueint;
                }
                else
                {
                    tempStartValue[0] = (byte)(valueint >> 8);
                    tempStartValue[1] = (byte)valueint;
                }

                current_ask.FieldINFO = tempStartValue;


                this.sc = new SessionController();
                this.session = sc.CreateSession(string.Empty);
                UploadCounterInternal(this.current_ask, this.expected_response);
            }
            else
            {

                // Controllo sulle coda per eventuale nuovo upload
                if (askMessageQueue.Count > 0)
                {

                    IMessage ask = askMessageQueue.Dequeue();
                    IMessage response = responseMessageQueue.Dequeue();
                    UploadPolitic uploadPolitic = uploadPoliticQueue.Dequeue();

                    switch (uploadPolitic)
                    {

                        case UploadPolitic.UploadPunctual:
                            sc = new SessionController();
                            this.session = sc.CreateSession(String.Empty);
                            UploadPunctualInternal(ask, response);
                            break;
                        case UploadPolitic.UploadCounter:
                            this.current_ask = ask;
                            this.expected_response = response;
                            this.start_info_value = ask.FieldINFO;
                            sc = new SessionController();
                            this.session = sc.CreateSession(String.Empty);
                            this.internalCounter = 0;
                            UploadCounterInternal(ask, response);
                            break;
                        case UploadPolitic.UploadNext:
                            this.current_ask = ask;
                            this.expected_response = response;
                            this.start_info_value = ask.FieldINFO;
                            sc = new SessionController();
                            this.session = sc.CreateSession(String.Empty);
                            UploadNextInternal(ask, response);
                            break;
                    }

                }
                else
                {
                    Close();
                }

            }
        }

        /// <summary>
        /// Effettuo l'invio tramite politica UploadNext.
        /// </summary>
        /// <param name="ask">Il comando da inviare.</param>
        /// <param name="response">La risposta che mi aspetto.</param>
        private void UploadNextInternal(IMessage ask, IMessage response)
        {
            this.session.Name = "UploadNextSession";

            sc.OnSessionError += new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
            sc.OnSessionResult += new SessionController.OnSessionResultEventHandler(sc_OnUploadNextSessionResult);

            UploadInternal(ask, response);
        }

        /// <summary>
        /// Gestisce la fine dell'upload in politica Next. Se non ho già raggiunto il numero dei comandi da inviare chiamo nuovamente l'upload.
        /// </summary>
        /// <param name="sessionResult">La sessione di upload.</param>
        private void sc_OnUploadNextSessionResult(Session sessionResult)
        {
            sc.OnSessionError -= new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
            sc.OnSessionResult -= new SessionController.OnSessionResultEventHandler(sc_OnUploadNextSessionResult);
            sc.Close(session);
            if (sessionResult.ExecuteOk)
            {

                sh = new SessionHelper();
                SessionItem[] ssi = sh.GetSessionItem(sessionResult);

                if (ssi != null)
                {
                    foreach (SessionItem si in ssi)
                    {
                        this.response_session.AddCommand(si.Message, si.Direction);
                    }
                }


                byte[] v = new byte[1] { 0x00 };
                current_ask = CommandController.TryParse(current_ask.FieldFT, current_ask.FieldFC, v);
                this.sc = new SessionController();
                this.session = sc.CreateSession(string.Empty);
                UploadNextInternal(this.current_ask, this.expected_response);


            }
            else
            {
                // Controllo sulle coda per eventuale nuovo upload
                if (askMessageQueue.Count > 0)
                {

                    IMessage ask = askMessageQueue.Dequeue();
                    IMessage response = responseMessageQueue.Dequeue();
                    UploadPolitic uploadPolitic = uploadPoliticQueue.Dequeue();

                    switch (uploadPolitic)
                    {

                        case UploadPolitic.UploadPunctual:
                            sc = new SessionController();
                            this.session = sc.CreateSession(String.Empty);
                            UploadPunctualInternal(ask, response);
                            break;
                        case UploadPolitic.UploadCounter:
                            this.current_ask = ask;
                            this.expected_response = response;
                            this.start_info_value = ask.FieldINFO;
                            sc = new SessionController();
                            this.session = sc.CreateSession(String.Empty);
                            this.internalCounter = 0;
                            UploadCounterInternal(ask, response);
                            break;
                        case UploadPolitic.UploadNext:
                            this.current_ask = ask;
                            this.expected_response = response;
                            this.start_info_value = ask.FieldINFO;
                            sc = new SessionController();
                            this.session = sc.CreateSession(String.Empty);
                            UploadNextInternal(ask, response);
                            break;
                    }

                }
                else
                {
                    Close();
                }
            }
        }

        /// <summary>
        /// Converte un array di byte in stringa formata da byte separati da uno spazio.
        /// </summary>
        /// <param name="bytes">L'array di byte da convertire.</param>
        /// <param name="gap">Numero di byte di spazio di separazione.</param>
        /// <returns>La stringa dell'array di byte.</returns>
        internal static String BytesToString(Byte[] bytes, int gap)
        {
            return BytesToString(bytes, 0, bytes.Length, gap);
        }
                
        /// <summary>
        /// Pare un array di byte in stringa.
        /// </summary>
        /// <param name="byteArray">L'array da trascrivere.</param>
        /// <param name="offset">L'offset di partenza.</param>
        /// <param name="length">La lunghezza di elementi da copiare.</param>
        /// <param name="gap">Distanza separatore di blocchi in byte</param>
        /// <returns>Una stringa contenente l'array formattato in successione di coppie di caratteri che rappresentano il byte</returns>
        internal static String BytesToString(Byte[] byteArray, int offset, int length, int gap)
        {
            if (byteArray == null) throw new System.ArgumentNullException("byteArray");

            System.Text.StringBuilder sb = new System.Text.StringBuilder(byteArray.Length * 2);
            if (byteArray.Length == 0) return String.Empty;

            if (length == -1) length = byteArray.Length - offset;

            if (offset < 0 || offset + length > byteArray.Length) throw new System.ArgumentOutOfRangeException("offset", offset, "offset is negative or beyond the byte array length");

            for (int i = 0; i < length; i++)
            {
                String hex = String.Format("{0:x2}", byteArray[offset + i]);
                if (i > 0 && gap > 0 && (i % gap == 0)) sb.Append("  ");
                sb.Append(hex);
            }
            return sb.ToString();
        }

    }
}
