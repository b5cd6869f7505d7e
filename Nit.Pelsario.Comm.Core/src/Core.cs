/*
 * Exposes a COM-visible endpoint for a serial protocol that writes frames, splits large messages
 * into numbered blocks, and turns incoming frames into message objects raised through events.
 * Callers set the configuration and call Open, then send with SendMessage or SendBlockedMessage.
 * Both copy the frame into messageData and write it under coreLock. Replies come back through
 * serialDevice_OnInternalDataReceived, which sends one further block per ExecuteAck, retries on
 * ExecuteNack or timeouts up to SendRetryCount, and appends incoming block data to message1 before
 * delivering it. blockedMessages, blockedMessageCount, messageData and the retry counters are the
 * state shared between the send calls and that handler.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Nit.Pelsario.Comm.Serial;
using Nit.Pelsario.Comm.Command;
using System.Text;
using System.Threading;
using Nit.CalraVia.Common.Logger;
using Nit.Pelsario.Comm.CommandManager;


namespace Nit.Pelsario.Comm.Core
{
    /// <summary>
    /// Published to COM with an automatically generated dual interface; the events declared below
    /// reach COM clients through the ICoreEvents source interface.
    /// </summary>
    [Guid("C8E77978-9FFA-4dcf-A135-9627ED28C435")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [ComSourceInterfaces(typeof(ICoreEvents))]
    public class Core
    {       

        #region Constants

        /// <summary>
        /// Frame-type byte values; ASK is the one compared against fieldFT, and a match makes the
        /// write wait for an answer.
        /// </summary>
        [ComVisible(false)]
        private const byte EXECUTE = 0x7D;
        [ComVisible(false)]
        private const byte ASK = 0x7E;
        [ComVisible(false)]
        private const byte RESPONSE = 0x7F;

        #endregion

        #region ComĀevent interface

        /// <summary>
        /// Codes reported through OnError; serialDevice_OnInternalError converts the serial layer's
        /// error to this type by numeric value, and BadChecksum is also raised directly by this
        /// class.
        /// </summary>
        [Guid("2A1E7BA8-7BE9-4a85-A206-CB94359FA836")]
        public enum Error : int
        {
            None = 0,
            Frame = 1,
            Overrun = 2,
            RXOver = 3,
            RXParity = 4,
            TXFull = 5,
            RXTimeout = 10,
            TXTimeout = 11,
            SessionTimeout = 12,
            UnexpectedMessage = 13,
            BadChecksum = 14,
        }

        [Guid("DB0CD35B-3884-48bc-9BBB-52FE57E5FC5A")]
        public delegate void OnDataReceivedEventHandler(object messageReceived);
        [Guid("41594306-4802-408d-8E8A-9664574B83A7")]
        public delegate void OnDataSendedEventHandler(object messageSended);
        [Guid("9A1CD0BE-3738-44a0-A5CC-52A022F60C64")]
        public delegate void OnErrorEventHandler(Error error);
        [Guid("5B9B1F3C-AC7E-4afc-ACB0-55DCE69214CF")]
        public delegate void OnBlockedMessagesEndSendingEventHandler(bool sending);
        [Guid("3B6628FD-42DE-4CAE-9F29-DB8EBD37FE91")]
        public delegate void OnProgressStepsSendingEventHandler(int actualStep,int totalSteps);

        /// <summary>
        /// Configuration text handed to SerialIO.OpenConnection; Open reads it at call time, so
        /// SetupConfiguration must come first.
        /// </summary>
        [ComVisible(false)]
        private string configXML;
        /// <summary>
        /// Countdown carried by the last incoming block frame; zero marks the final block of a
        /// split message.
        /// </summary>
        [ComVisible(false)]
        private int chkpacknumber = 0;

        [DispId(5)]
        public bool IsConnected { get { return isConnected; } }
        /// <summary>
        /// Write-only; zero disables retries. The value is cast to uint, so -1 becomes 4294967295.
        /// The internal counter restarts at 1, so a value of 3 allows two resends (counter 1 to 2,
        /// then 2 to 3).
        /// </summary>
        [DispId(6)]
        public int SendRetryCount { set { sendRetryCount = (uint)value; } }
        /// <summary>
        /// Number of progress steps reported over one block transfer; assigning 0 restores the
        /// default of 50, so this setter never stores 0.
        /// </summary>
        [ComVisible(false)]

        public int ProgressStepsParameter { get { return progressStepParameter; } set { if (value != 0) progressStepParameter = value; else progressStepParameter = 50; } }

        /// <summary>
        /// Raised for each received frame that passes its FCS check, and again with the rebuilt
        /// message1 after the final incoming block; not raised for an ExecuteAck consumed while
        /// outgoing blocks remain.
        /// </summary>
        [DispId(12)]
        public event OnDataReceivedEventHandler OnDataReceived;

        /// <summary>
        /// Raised after every write, including retries, even when the write returned false.
        /// </summary>
        [DispId(13)]
        public event OnDataSendedEventHandler OnDataSended;

        [DispId(14)]
        public event OnErrorEventHandler OnError;

        /// <summary>
        /// Raised with true when the ack for the last outgoing block arrives, and with false when a
        /// NACK aborts a transfer.
        /// </summary>
        [DispId(15)]
        public event OnBlockedMessagesEndSendingEventHandler OnBlockedMessagesEndSending;

        /// <summary>
        /// Reports (actualStep, ProgressStepsParameter); UpdateProgressStep decides when it fires.
        /// </summary>
        [DispId(17)]
        public event OnProgressStepsSendingEventHandler OnProgressStepsSending;

        [ComVisible(false)]
        private bool isConnected = false;
        [ComVisible(false)]
        private SerialIO serialDevice = null;
        /// <summary>
        /// The frame most recently handed to serialDevice.Write; RetrySendMessageInternal rewrites
        /// this struct unchanged, so each send path fills it before writing.
        /// </summary>
        [ComVisible(false)]
        private SerialIO.MessageDataStruct messageData = new SerialIO.MessageDataStruct();
        /// <summary>
        /// Held by SendMessageInternal, SendBlockedMessageInternal and RetrySendMessageInternal
        /// around their writes; the receive handler's write of the next block does not take it.
        /// </summary>
        [ComVisible(false)]
        private object coreLock = new Object();
        /// <summary>
        /// Outgoing blocks not yet written; it is decremented before each block write, so it reads
        /// 0 once the last block has gone out. The receive path also stores an incoming countdown
        /// here.
        /// </summary>
        [ComVisible(false)]
        private int blockedMessageCount = 0;
        /// <summary>
        /// Collects the INFO bytes of incoming block frames; it is replaced with a new Message
        /// after the rebuilt message is delivered.
        /// </summary>
        [ComVisible(false)]
        private Message message1 = new Message();
        /// <summary>
        /// Set when an incoming block passes its FCS check; together with chkpacknumber 0 it
        /// triggers delivery of message1.
        /// </summary>
        [ComVisible(false)]
        public bool packMessage = false;
        /// <summary>
        /// Set after a rebuilt message is delivered; the next SendMessageInternal call clears it
        /// and returns true without writing.
        /// </summary>
        [ComVisible(false)]
        public bool chkPack = false;
        /// <summary>
        /// Blocks of the current outgoing transfer; the next one to send sits at index Length -
        /// blockedMessageCount.
        /// </summary>
        [ComVisible(false)]
        private IMessage[] blockedMessages = null;
        [ComVisible(false)]
        private uint sendRetryCount = 0;
        /// <summary>
        /// Attempts used for the current frame, starting at 1 and compared against sendRetryCount.
        /// </summary>
        [ComVisible(false)]
        private uint sendRetryCountInternal = 0;
        /// <summary>
        /// Flags passed to the last write, kept so a retry repeats that write with the same
        /// settings.
        /// </summary>
        [ComVisible(false)]
        private bool _waitAnswer = false;
        [ComVisible(false)]
        private bool _armTimeout = false;
        [ComVisible(false)]
        private bool logging = false;
        /// <summary>
        /// Copy of the last frame written; retries and block sends pass it to OnDataSended.
        /// </summary>
        [ComVisible(false)]
        private IMessage lastSendedMessage = new Message();
        [ComVisible(false)]
        private int progressStepParameter = 50;
        /// <summary>
        /// Blocks between progress reports, from integer division; 0 means a report after every
        /// block.
        /// </summary>
        [ComVisible(false)]
        private int progressStep = 0;
        /// <summary>
        /// Progress steps earned per block, for example 50 steps over 200 blocks gives 0.25.
        /// </summary>
        [ComVisible(false)]
        private float BlockMsgUnit = 0;
        /// <summary>
        /// Set by GetBlockMessagesInternal, and true only when its first test returns the message
        /// whole.
        /// </summary>
        [ComVisible(false)]
        private bool isOneBlockedMessage = false;

        #endregion

        #region Constructor

        /// <summary>
        /// Internal, so instances are created inside the assembly; subscribes to the serial layer's
        /// receive and error callbacks, which carry all protocol state changes after a send.
        /// </summary>
        internal Core()
        {
            serialDevice = new SerialIO();
            serialDevice.OnInternalDataReceived += new SerialIO.OnInternalDataReceivedEventHandler(serialDevice_OnInternalDataReceived);
            serialDevice.OnInternalError += new SerialIO.OnInternalErrorEventHandler(serialDevice_OnInternalError);
        }

        #endregion

        #region Public methods

        [DispId(7)]
        public void SetupConfiguration(string configXML)
        {
            this.configXML = configXML;
        }
        [DispId(8)]
        public bool Open(string deviceName, bool logging)
        {
            this.logging = logging;
            // Opens the logger under this assembly's major, minor and build numbers; Close and
            // ExitHandler close it only when logging was requested here.
            if (logging)
                Log.Open("PelsaRio", System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major,
                                    System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor,
                                    System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Build);
            isConnected = serialDevice.OpenConnection(deviceName, configXML);
            return isConnected;
        }
        [DispId(9)]
        public bool Close()
        {
            // Cleared before closing, so later sends return false even if CloseConnection fails.
            isConnected = false;
            bool retValue=serialDevice.CloseConnection();
            if (logging)
                Log.Close();
            return retValue;
        }
        [DispId(10)]
        public bool SendMessage(object message)
        {
            // Passing true lets the send reset the retry counter when the frame arms a timeout.
            return SendMessageInternal(message, true);
        }
        [DispId(11)]
        public bool SendBlockedMessage(object message, int maxByteToSend)
        {
            return SendBlockedMessageInternal(message, maxByteToSend, true);
        }
        [DispId(18)]
        public void ExitHandler()
        {
            // Releases the port and drops the SerialIO reference; unlike Close it leaves
            // isConnected unchanged.
            if (serialDevice != null)
            {
                serialDevice.CloseConnection();
                serialDevice = null;
            }
            if (logging)
                Log.Close();
        }
        [DispId(19)]
        public IMessage[] SplitMessage(IMessage completeMessage, int maxByteToSend)
        {
            // Returns the same blocks as GetBlockMessages, under its own COM DispId.
            return GetBlockMessages(completeMessage, maxByteToSend);
        }


        #endregion

        #region Building messages

        [ComVisible(false)]
        private void serialDevice_OnInternalDataReceived(SerialIO.MessageDataStruct messageReceived)
        {
            object command = null;
            // When the parser returns null a plain Message carries the fields instead, and the
            // casts below treat every result as IMessage.
            command = CommandController.TryParse(messageReceived.fieldFT, messageReceived.fieldFC, messageReceived.fieldPD);
            if (command == null)
            {
                command = new Message();
            }

            ((IMessage)command).FieldFT = messageReceived.fieldFT;
            ((IMessage)command).FieldFC = messageReceived.fieldFC;
            ((IMessage)command).FieldPD = messageReceived.fieldPD;
            // INFO is copied only when present, leaving the message's own value otherwise.
            if (messageReceived.fieldINFO != null)
                ((IMessage)command).FieldINFO = messageReceived.fieldINFO;
            ((IMessage)command).FieldFCS = messageReceived.fieldFCS;

            // Command kinds are recognised by their ToString text, so these literals must match
            // what the parsed command returns.
            if (((IMessage)command).ToString() == "ExecuteNack")
            {
                // With retries enabled and attempts left, the frame in messageData is resent with
                // the stored flags and the NACK is not reported; once attempts run out it falls
                // through to NackReceived.
                if (sendRetryCount != 0)
                {
                    if (sendRetryCountInternal < sendRetryCount)
                    {
                        sendRetryCountInternal++;
                        RetrySendMessageInternal(_waitAnswer, _armTimeout);
                        return;
                    }
                }

                NackReceived(command);
            }

            else
            {
                // A count above zero means outgoing blocks remain; only ExecuteAck and ExecuteNack
                // are acted on here, and other frames are neither raised nor reported.
                if (blockedMessageCount > 0)
                {
                    if (((IMessage)command).ToString() == "ExecuteAck")
                    {
                        // Stops when NackReceived has already cleared the transfer or the counter
                        // holds an incoming countdown larger than the outgoing array.
                        if (this.blockedMessages == null || this.blockedMessageCount > this.blockedMessages.Length)
                            return;
                        // Index Length - count picks the next unsent block: with 4 blocks the
                        // first send leaves count 3, so the first ack selects index 1 and leaves
                        // count 2.
                        this.messageData.fieldFT = ((Message)this.blockedMessages[blockedMessages.Length - blockedMessageCount]).FieldFT;
                        this.messageData.fieldFC = ((Message)this.blockedMessages[blockedMessages.Length - blockedMessageCount]).FieldFC;
                        this.messageData.fieldPD = ((Message)this.blockedMessages[blockedMessages.Length - blockedMessageCount]).FieldPD;
                        this.messageData.fieldINFO = ((Message)this.blockedMessages[blockedMessages.Length - blockedMessageCount]).FieldINFO;
                        this.messageData.fieldFCS = ((Message)this.blockedMessages[blockedMessages.Length - blockedMessageCount]).FieldFCS;
                        this.lastSendedMessage = (Message)this.blockedMessages[blockedMessages.Length - blockedMessageCount].Clone();
                        this.blockedMessageCount--;

                        UpdateProgressStep();
                        
                        _waitAnswer = false;
                        // Each block after the first arms the timeout without waiting for an
                        // answer, whatever its FC byte.
                        _armTimeout = true;
                        serialDevice.Write(this.messageData, false, true, false, false);
                        if (logging)
                        {
                            Log.WriteMessage("Nit.PelsaRio.Comm.Core", "serialDevice_OnInternalDataReceived", "Sended packet number: " +
                                (blockedMessages.Length - blockedMessageCount) +
                                " Packet: " +
                                GetBytesToHexString(this.lastSendedMessage.ToByteArray()));
                        }
                        if (OnDataSended != null)
                            OnDataSended(this.lastSendedMessage);
                        // Each new block starts its attempt count afresh.
                        this.sendRetryCountInternal = 1;
                    }
                    else if (((IMessage)command).ToString() == "ExecuteNack")
                    {
                        NackReceived(command);
                    }
                }
                else
                {
                    // Compares the decimal text of the first PD byte, so it matches byte value 21
                    // (0x15), which GetBlockMessagesInternal writes into blocks split from a
                    // message whose PD starts with 5.
                    if (messageReceived.fieldPD[0].ToString() == "21")
                    {
                        // Only frames with at least five PD bytes (marker, two countdown bytes,
                        // two length bytes) are appended to message1.
                        if (messageReceived.fieldPD.Length > 4)
                        {
                            if (((Message)command).ValidateFCS())
                                packMessage = true;

                            int lenghtInfo1 = 0;
                            // Reassembly runs only while a receive handler is attached.
                            if (OnDataReceived != null)
                            {
                                // Joins the decimal text of the two countdown bytes: bytes 0 and 3
                                // give "03", which parses to 3. The value also goes into
                                // blockedMessageCount, the counter tested before the
                                // outgoing-block branch, so while it is above zero the next frame
                                // is handled by that branch.
                                chkpacknumber = int.Parse(messageReceived.fieldPD[1].ToString() + messageReceived.fieldPD[2].ToString());
                                blockedMessageCount = chkpacknumber;

                                if (((IMessage)message1).FieldINFO != null)
                                    lenghtInfo1 = ((IMessage)message1).FieldINFO.Length;
                                int lenghtInfo2 = messageReceived.fieldINFO.Length;

                                // Builds a new buffer holding the earlier INFO followed by this
                                // block's INFO.
                                byte[] buffer = new byte[lenghtInfo1 + lenghtInfo2];

                                for (int i = 0; i < lenghtInfo1; i++)
                                    buffer[i] = ((IMessage)message1).FieldINFO[i];
                                for (int i = 0; i < lenghtInfo2; i++)
                                    buffer[lenghtInfo1 + i] = messageReceived.fieldINFO[i];

                                ((IMessage)message1).FieldINFO = buffer;
                                if (logging)
                                {
                                    Log.WriteMessage("Nit.PelsaRio.Comm.Core", "serialDevice_OnInternalDataReceived", "Received packet number: " +
                                            chkpacknumber);
                                }

                                // On the final block (countdown 0) message1 takes this frame's FT
                                // and FC and a three-byte PD: 5, then this block's two length
                                // bytes.
                                if (chkpacknumber == 0)
                                {
                                    message1.FieldPD = new byte[3];
                                    ((IParse)message1).FieldFT = messageReceived.fieldFT;
                                    ((IParse)message1).FieldFC = messageReceived.fieldFC;
                                    ((IParse)message1).FieldPD[0] = 0x05;
                                    ((IParse)message1).FieldPD[1] = messageReceived.fieldPD[3];
                                    ((IParse)message1).FieldPD[2] = messageReceived.fieldPD[4];
                                }
                            }
                        }

                        // ExecuteAckCont sets the timeout flag that a later retry reuses.
                        if (((IMessage)command).ToString() == "ExecuteAckCont")
                        {
                            _armTimeout = true;
                        }

                        if (((Message)command).ValidateFCS())
                        {
                            if (OnDataReceived != null)
                                OnDataReceived(command);

                            // The rebuilt message is raised right after the final block itself;
                            // chkPack then turns the next SendMessage call into one that returns
                            // true without writing.
                            if (packMessage && chkpacknumber == 0)
                            {
                                packMessage = false;
                                chkPack = true;
                                OnDataReceived(message1);
                                if (logging)
                                {
                                    Log.WriteMessage("Nit.PelsaRio.Comm.Core", "blockedmessage_reconstruction", "Reconstructed frame: " +
                                            message1.FieldFT.ToString("X") +
                                            BytesToString(message1.FieldFC,0,1,0)+
                                            BytesToString(message1.FieldPD, 0, 3, 0) +
                                            BytesToString(message1.FieldINFO,0,message1.FieldINFO.Length,0));
                                }
                                // A fresh buffer, so the next split message starts empty.
                                message1 = new Message();
                            }
                        }
                        else
                        {
                            if (OnError != null)
                                OnError(Error.BadChecksum);
                        }
                    }
                    else
                    {
                        if (((IMessage)command).ToString() == "ExecuteAckCont")
                        {
                            _armTimeout = true;
                        }

                        if (((Message)command).ValidateFCS())
                        {
                            if (OnDataReceived != null)
                                OnDataReceived(command);

                            // The ack for the last outgoing block arrives after
                            // blockedMessageCount reached 0, so it lands here and completes the
                            // transfer.
                            if (((IMessage)command).ToString() == "ExecuteAck")
                            {
                                if (blockedMessages != null && blockedMessages.Length > 0)
                                {
                                    if (blockedMessageCount == 0)
                                    {
                                        if (OnBlockedMessagesEndSending != null)
                                        {
                                            OnBlockedMessagesEndSending(true);
                                            // Rechecked after the handler returns, since the
                                            // handler may call back into this class and change the
                                            // transfer state; the array is dropped only while the
                                            // counter is still 0.
                                            if (blockedMessageCount == 0)
                                            {
                                                blockedMessages = null;
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        else
                        {
                            if (OnError != null)
                                OnError(Error.BadChecksum);
                        }
                    }
                }
            }
        }
        
        [ComVisible(false)]
        private string BytesToString(byte[] byteArray, int offset, int length, int gap)
        {
            if (byteArray == null)
                throw new ArgumentNullException("byteArray");
            StringBuilder result = new StringBuilder(byteArray.Length * 2);
            if (byteArray.Length == 0)
                return string.Empty;
            if (length == -1)
                length = byteArray.Length - offset;
            if ((offset < 0) || (offset + length > byteArray.Length))
                throw new ArgumentOutOfRangeException("offset", (object)offset, "offset is negative or beyond the byte array length");
            for (int i = 0; i < length; i++)
            {
                string hexValue = String.Format("{0:x2}", byteArray[offset + i]);
                if (((i > 0) && (gap > 0)) && ((i % gap) == 0))
                    result.Append("  ");
                result.Append(hexValue);
            }
            return result.ToString();
        }
        [ComVisible(false)]
        private void serialDevice_OnInternalError(SerialIO.ComunicationError error)
        {
            Error err = (Error)error;
            if (err == Error.RXTimeout || err == Error.TXTimeout)
            {
                if (sendRetryCount != 0)
                {
                    if (sendRetryCountInternal < sendRetryCount)
                    {
                        sendRetryCountInternal++;
                        RetrySendMessageInternal(_waitAnswer, _armTimeout);
                        return;
                    }
                }
            }

            if (OnError != null)
                OnError((Error)error);
        }
        
        [ComVisible(false)]
        private bool RetrySendMessageInternal(bool waitAnswer, bool armTimeout)
        {
            try
            {
                Monitor.Enter(coreLock);

                bool retValue = serialDevice.Write(this.messageData,
                                                                    waitAnswer,
                                                                    armTimeout,
                                                                    false,
                                                                    false);
                if (OnDataSended != null)
                    OnDataSended(this.lastSendedMessage);

                return retValue;
            }
            catch
            {
            }
            finally
            {
                Monitor.Exit(coreLock);
            }
            return false;
        }

        [ComVisible(false)]
        private bool SendMessageInternal(object message, bool setupRetry)
        {
            try
            {
                Monitor.Enter(coreLock);

                this.blockedMessageCount = 0;
                this.blockedMessages = null;
                bool waitAnswer = false;
                bool armTimeout = false;
                if (this.isConnected)
                {
                    this.messageData.fieldFT = ((Message)message).FieldFT;
                    this.messageData.fieldFC = ((Message)message).FieldFC;
                    this.messageData.fieldPD = ((Message)message).FieldPD;
                    this.messageData.fieldINFO = ((Message)message).FieldINFO;
                    this.messageData.fieldFCS = ((Message)message).FieldFCS;
                    // Only the ASK frame type waits for an answer.
                    if (this.messageData.fieldFT == ASK)
                        waitAnswer = true;
                    // An FC byte above 1 always arms the timeout and, with setupRetry, resets
                    // attempts to 1; FC byte 1 arms it only when INFO is present; 0 arms nothing.
                    if (this.messageData.fieldFC[0] > 1)
                    {
                        armTimeout = true;
                        if (setupRetry)
                            this.sendRetryCountInternal = 1;
                    }
                    else if (this.messageData.fieldFC[0] == 1)
                    {
                        if (this.messageData.fieldINFO != null)
                            armTimeout = true;
                    }
                    // After a rebuilt incoming message was delivered, this one call skips the
                    // write and reports success.
                    if (this.chkPack)
                    {
                        this.chkPack = false;
                        return true;
                    }
                    // Stored so that timeouts and NACKs retry with the same flags.
                    _waitAnswer = waitAnswer;
                    _armTimeout = armTimeout;
                    bool retValue = serialDevice.Write(this.messageData,
                                                                        waitAnswer,
                                                                        armTimeout,
                                                                        false,
                                                                        false);
                    // Cloned after the write; OnDataSended here receives the caller's object,
                    // while later retries report the clone.
                    this.lastSendedMessage = ((IMessage)message).Clone();
                    if (OnDataSended != null)
                        OnDataSended(message);
                    return retValue;
                }
            }
            catch (Exception)
            {
                
            }

            finally
            {
                Monitor.Exit(coreLock);
            }
            return false;
        }

        [ComVisible(false)]
        public int NumOfBlockedMessages(IMessage message, int maxByteToSend)
        {
            return GetBlockMessages(message, maxByteToSend).Length;
        }

        [ComVisible(false)]
        private bool SendBlockedMessageInternal(object message, int maxByteToSend, bool setupRetry)
        {
            try
            {
                Monitor.Enter(coreLock);

                this.blockedMessages = GetBlockMessages((IMessage)message, maxByteToSend);
                this.blockedMessageCount = blockedMessages.Length;

                if (progressStepParameter != 0)
                {
                    // For example 200 blocks with 50 steps gives progressStep 4 and BlockMsgUnit
                    // 0.25; 10 blocks gives progressStep 0 and BlockMsgUnit 5, so every block is
                    // reported.
                    progressStep = this.blockedMessageCount / progressStepParameter;
                    BlockMsgUnit = (float)progressStepParameter / (float)this.blockedMessageCount;
                }

                if (logging)
                {
                    Log.WriteMessage("Nit.PelsaRio.Comm.Core", "SendBlockedMessageInternal", "Total number of packets(blocked messages) to send: " +
                                this.blockedMessageCount);
                }

                if (blockedMessageCount > 0)
                {
                    bool waitAnswer = false;
                    bool armTimeout = false;
                    // When not connected the split state stays set, nothing is written and false
                    // is returned.
                    if (this.isConnected)
                    {
                        this.messageData.fieldFT = ((Message)this.blockedMessages[0]).FieldFT;
                        this.messageData.fieldFC = ((Message)this.blockedMessages[0]).FieldFC;
                        this.messageData.fieldPD = ((Message)this.blockedMessages[0]).FieldPD;
                        this.messageData.fieldINFO = ((Message)this.blockedMessages[0]).FieldINFO;
                        this.messageData.fieldFCS = ((Message)this.blockedMessages[0]).FieldFCS;
                        if (this.messageData.fieldFT == ASK)
                            waitAnswer = true;
                        // Only the first block follows this FC rule; unlike SendMessageInternal,
                        // FC byte 1 arms no timeout here even with INFO.
                        if (this.messageData.fieldFC[0] > 1)
                        {
                            armTimeout = true;
                            if (setupRetry)
                                this.sendRetryCountInternal = 1;
                        }
                        // Decremented before the write, so the count already excludes this block
                        // when UpdateProgressStep and the receive handler read it.
                        this.blockedMessageCount--;
                        _waitAnswer = waitAnswer;
                        _armTimeout = armTimeout;
                        bool retValue = serialDevice.Write(this.messageData,
                                                                            waitAnswer,
                                                                            armTimeout,
                                                                            false,
                                                                            false);
                        if (retValue)
                        {
                            // Progress is reported for the first block only when its write
                            // succeeded.
                            UpdateProgressStep();
                        }


                        if (logging)
                        {
                            Log.WriteMessage("Nit.PelsaRio.Comm.Core", "SendBlockedMessageInternal", "Sended packet number: " +
                                (blockedMessages.Length - blockedMessageCount) +
                                " Packet: " +
                                GetBytesToHexString(this.lastSendedMessage.ToByteArray()));
                        }
                        this.lastSendedMessage = ((Message)this.blockedMessages[0]).Clone();
                        if (OnDataSended != null)
                            OnDataSended(this.lastSendedMessage);
                        return retValue;
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }

            finally
            {
                Monitor.Exit(coreLock);
            }
            return false;
        }
        /// <summary>
        /// Split a big message, sending data block by block
        /// </summary>
        /// <param name="completeMessage">The message to send block by block</param>
        /// <returns>A vector of messages</returns>
        [DispId(20)]
        public IMessage[] GetBlockMessages(IMessage completeMessage, int maxByteToSend)
        {
            return GetBlockMessagesInternal(completeMessage, maxByteToSend);
        }
        
        [ComVisible(false)]
        private IMessage[] GetBlockMessagesInternal(IMessage completeMessage, int maxByteToSend)
        {
            // The source's first PD byte selects the layout: 7 gives a four-byte length field, any
            // other value two bytes; it is 0 when PD is null.
            byte filedPD1 = 0;
            if (((IParse)completeMessage).FieldPD != null)
                filedPD1 = ((IParse)completeMessage).FieldPD[0];

            List<IMessage> blockMessages = null;
            isOneBlockedMessage = false;
            if (completeMessage.FieldINFO == null || (completeMessage.ToByteArray().Length <= maxByteToSend))
            {
                isOneBlockedMessage = true;
                blockMessages = new List<IMessage>();
                blockMessages.Add(completeMessage);
                return blockMessages.ToArray();
            }
            else
            {
                //number of bytes for ft,fc,filedPD and checksum if ExecuteMd else number of  bytes for ft,fc,filedPD and checksum
                int headerByteBlockedMessage = 0;
                // Header size is one FT byte, the FC bytes, the PD bytes and two checksum bytes;
                // with a one-byte FC and a PD starting with 5 this is 1+1+5+2 = 9.
                if (filedPD1 == 0x07)
                {
                    headerByteBlockedMessage = 1 + ((IParse)completeMessage).FieldFC.Length + 7 + 2;
                }
                else
                {
                    headerByteBlockedMessage = 1 + ((IParse)completeMessage).FieldFC.Length + 5 + 2;
                }

                // A buffer no larger than the header leaves no room for INFO, so the split is
                // refused with an exception.
                if (maxByteToSend <= headerByteBlockedMessage)
                {
                    Log.WriteMessage("", "", "{0} {1}. {2}.", "It's impossible to send message for the buffer =" + maxByteToSend + " The buffer can not equal or smaller of 10 byte");
                    throw new Exception(string.Format("{0} {1}. {2}.", "It's impossible to send message for the buffer =", maxByteToSend, "The buffer can not equal or smaller of 10 byte"));
                }
                int blockMessageInfoByte = maxByteToSend - headerByteBlockedMessage;
                int infoLenght = completeMessage.FieldINFO.Length;

                // INFO shorter than one block's capacity returns the original message unsplit,
                // even though its serialized form exceeded maxByteToSend.
                if (infoLenght < blockMessageInfoByte)
                {
                    blockMessages = new List<IMessage>();
                    blockMessages.Add(completeMessage);
                    return blockMessages.ToArray();
                }
                else
                {
                    //remainder of the division of info byte / pacchetto
                    int reminder = 0;
                    // With header 9 and maxByteToSend 20 the capacity is 11: 25 INFO bytes give 2
                    // remainder 3, rounded up to 3 blocks of 11, 11 and 3; 22 bytes give exactly 2
                    // blocks of 11.
                    int numOfMessage = Math.DivRem(infoLenght, (maxByteToSend - headerByteBlockedMessage), out reminder);

                    int[] infoByteArray = null;
                    if (reminder > 0)
                    {
                        numOfMessage += 1;
                    }

                    //number of messages to send
                    infoByteArray = new int[numOfMessage];
                    for (int i = 0; i < (numOfMessage - 1); i++)
                    {
                        infoByteArray[i] = maxByteToSend - headerByteBlockedMessage;
                    }

                    if (reminder > 0)
                        infoByteArray[numOfMessage - 1] = reminder;
                    else
                        infoByteArray[numOfMessage - 1] = maxByteToSend - headerByteBlockedMessage;

                    int numberByteInfoOfCompleteMessage = 0;
                    blockMessages = new List<IMessage>(numOfMessage);
                    for (int indexBlockedMessage = 0; indexBlockedMessage < numOfMessage; indexBlockedMessage++)
                    {

                        Message mm = new Message();
                        mm.FieldFT = ((IParse)completeMessage).FieldFT;
                        mm.FieldFC = ((IParse)completeMessage).FieldFC;

                        // PD is sized by the source's first PD byte, and the marker is 0x10 plus
                        // that byte, so 5 becomes 0x15.
                        mm.FieldPD = new byte[filedPD1];
                        byte pd1 = (byte)(0x10 + filedPD1);
                        mm.FieldPD[0] = (byte)pd1;
                        // Number of blocks after this one, big-endian in two bytes: for 3 blocks
                        // the values are 2, 1 and 0, so 0 marks the last block.
                        int num = numOfMessage - (indexBlockedMessage + 1);
                        mm.FieldPD[1] = (byte)(num >> 8);
                        mm.FieldPD[2] = (byte)(num);
                        int infoByte = infoByteArray[indexBlockedMessage];
                        // The block's INFO length follows in big-endian order, four bytes for
                        // layout 7 and two otherwise.
                        if (filedPD1 == 0x07)
                        {
                            mm.FieldPD[3] = (byte)(infoByteArray[indexBlockedMessage] >> 24);
                            mm.FieldPD[4] = (byte)(infoByteArray[indexBlockedMessage] >> 16);
                            mm.FieldPD[5] = (byte)(infoByteArray[indexBlockedMessage] >> 8);
                            mm.FieldPD[6] = (byte)(infoByteArray[indexBlockedMessage]);

                        }
                        else
                        {
                            mm.FieldPD[3] = (byte)(infoByteArray[indexBlockedMessage] >> 8);
                            mm.FieldPD[4] = (byte)(infoByteArray[indexBlockedMessage]);
                        }

                        mm.FieldINFO = new byte[infoByteArray[indexBlockedMessage]];
                        // numberByteInfoOfCompleteMessage runs across all blocks, so the blocks
                        // take consecutive slices of the source INFO.
                        for (int infArray = 0; infArray < infoByteArray[indexBlockedMessage]; infArray++)
                        {

                            int i10 = numberByteInfoOfCompleteMessage;
                            mm.FieldINFO[infArray] = completeMessage.FieldINFO[i10];
                            numberByteInfoOfCompleteMessage++;
                        }
                        // Each block gets its own checksum over its new fields.
                        mm.CalculateFCS();
                        blockMessages.Add(mm);
                    }
                    return blockMessages.ToArray();
                }
            }
        }
        [ComVisible(false)]
        private string GetBytesToHexString(byte[] bytes)
        {
            StringBuilder StrBytes = new StringBuilder(bytes.Length);
            for (int i = 0; i < bytes.Length; i++)
            {
                StrBytes.Append(bytes[i].ToString("X2"));
            }
            return StrBytes.ToString();
        }
        [ComVisible(false)]
        private void NackReceived(object message)
        {
            if (blockedMessages != null)
            {

                if (OnBlockedMessagesEndSending != null)
                {

                    OnBlockedMessagesEndSending(false);
                }
                blockedMessageCount = 0;
                blockedMessages = null;
            }
            if (((Message)message).ValidateFCS())
            {
                if (OnDataReceived != null)
                    OnDataReceived(message);
            }
            else
            {
                if (OnError != null)
                    OnError(Error.BadChecksum);
            }
        }
        [ComVisible(false)]
        private void UpdateProgressStep()
        {
            int actualStep = 0;

            if (progressStep == 0)
            {
                actualStep = (int)(BlockMsgUnit * (blockedMessages.Length - blockedMessageCount));
                if (OnProgressStepsSending != null)
                    OnProgressStepsSending(actualStep, progressStepParameter);
            }
            else if (((blockedMessages.Length - blockedMessageCount) % progressStep == 0 || blockedMessageCount == 0))
            {
                if (OnProgressStepsSending != null)
                {
                    actualStep = (int)Math.Round((double)(BlockMsgUnit * (blockedMessages.Length - blockedMessageCount)));
                    // Each report is also printed to the console.
                    Console.WriteLine("BlockMsgUnit: {0},actualStep: {1}, numBlocco: {2}", BlockMsgUnit, actualStep, blockedMessages.Length - blockedMessageCount);
                    OnProgressStepsSending(actualStep, progressStepParameter);
                }
            }
        }

        #endregion
    }
}
