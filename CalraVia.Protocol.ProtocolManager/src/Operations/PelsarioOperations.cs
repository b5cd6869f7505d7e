/*
 * Runs upload, download and firmware-version reads against a serial device through the Pelsario
 * libraries. Each operation opens its own Core on the current COM port with Open and closes it in
 * a finally block, so the port is released whether the operation succeeds or throws. The libraries
 * answer through events, and each operation turns them into a blocking call by waiting on an event
 * or polling shared counters until a deadline derived from operation.Timeout, then throws
 * BTException on silence or error.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.FileManagement;
using CalraVia.Protocol.ProtocolManager.Model;
using Nit.Pelsario.Comm.Command;
using Nit.Pelsario.Comm.CommandManager;
using Nit.Pelsario.Comm.Core;
using Nit.Pelsario.Comm.SessionManager;
using Nit.Pelsario.DownloadLib;
using Nit.Pelsario.UploadLib;
using PelsarioCore = Nit.Pelsario.Comm.Core.Core;

namespace CalraVia.Protocol.ProtocolManager.Operations
{
    /// <summary>
    /// The operations on a device reached over its USB serial port ("COM&lt;n&gt;" of the current
    /// protocol provider), through the Pelsario libraries. A configuration is a set of session XML
    /// documents (the format SessionController.CreateSessionFromXml reads): a download sends each
    /// document handed in as one session; an upload asks the device, for each Execute frame of the
    /// documents handed in, its Ask counterpart and gives the documents back filled with the answers.
    /// </summary>
    internal static class PelsarioOperations
    {
        /// <summary>The configuration section an upload reads.</summary>
        private static readonly byte[] ConfigurationSection = { 0x01 };

        #region Operations

        /// <summary>Reads the configuration the documents handed in (FileListTx) describe into the upload folder (FileListRx).</summary>
        internal static void Upload(ProtocolManager manager, PELSARIOSingleDeviceInfo device, ProtocolOperationInfo operation, string tmpFolder)
        {
            // Files land in CodeBaseForUploadedFiles when it is given, else in the temporary
            // folder. The documents and asked lists keep the loaded documents and their asked
            // frames in the order the write-back below relies on.
            string folder = string.IsNullOrEmpty(operation.CodeBaseForUploadedFiles) ? tmpFolder : operation.CodeBaseForUploadedFiles;
            Directory.CreateDirectory(folder);
            var documents = new List<KeyValuePair<string, XmlDocument>>();
            var asked = new List<XmlNode>();
            PelsarioCore core = Open(manager, operation);
            try
            {
                var uploader = new Uploader(ConfigurationSection, ref core);
                foreach (BTFileInfo file in operation.FileListTx)
                {
                    var doc = new XmlDocument();
                    doc.Load(file.FullPath);
                    documents.Add(new KeyValuePair<string, XmlDocument>(Path.GetFileName(file.FullPath), doc));
                    // Each frame named Execute<family> is requested with Ask<family> and answered
                    // by Response<family>, and families with no Ask command are left as they are.
                    // For example, a frame ExecuteX whose pd text is 0A0B0C, where AskX's INFO
                    // template is one byte long, is requested with index 0A; if AskX has no INFO,
                    // the index is null.
                    foreach (XmlNode frame in doc.SelectNodes("//frames/*[starts-with(@name, 'Execute')]"))
                    {
                        string family = frame.Attributes["name"].Value.Substring("Execute".Length);
                        if (!CommandController.CommandsList.ContainsKey("Ask" + family))
                            continue;
                        // an ask that takes an index asks for the frame's own (the first bytes of its INFO)
                        byte[] askInfo = CommandController.CommandsList["Ask" + family].FieldINFO;
                        byte[] info = Hex(frame.SelectSingleNode("pd").InnerText.Trim());
                        byte[] index = askInfo == null ? null : info.Take(askInfo.Length).ToArray();
                        uploader.AddUploadCommand("Ask" + family, index, "Response" + family, Uploader.UploadPolitic.UploadPunctual);
                        asked.Add(frame);
                    }
                }
                // Documents with no askable frame fail before anything is sent.
                if (asked.Count == 0)
                    throw new BTException(BTException.glcErrInvalDevConfigParam, "Nothing to ask the device for");

                Session responses = null;
                string error = null;
                var done = new ManualResetEvent(false);
                uploader.OnUploadResult += (result, additional, responseSession) =>
                {
                    // Only the first result counts; callbacks that arrive after done is set are
                    // ignored.
                    if (done.WaitOne(0))
                        return;
                    if (result == Uploader.UploadError.None)
                        responses = responseSession;
                    else
                        error = result + ": " + additional;
                    done.Set();
                };
                uploader.Execute();
                // The wait grows with the number of requests: with a 5000 ms timeout and 3
                // requests it is 5000 × 7 = 35000 ms.
                if (!done.WaitOne(operation.Timeout * (asked.Count + 4)))
                    throw new BTException(BTException.glcErrInvalDevConfigParam, "The device does not answer");
                if (error != null)
                    throw new BTException(BTException.glcErrInvalDevConfigParam, "The device gave no configuration (" + error + ")");

                SessionItem[] items = new SessionHelper().GetSessionItem(responses);
                // Answers are paired with frames by position. The i-th session item fills the i-th
                // asked frame, with its PD as hex in the val attribute and its INFO as hex in the
                // element text.
                for (int i = 0; i < asked.Count; i++)
                {
                    XmlNode pd = asked[i].SelectSingleNode("pd");
                    pd.Attributes["val"].Value = Hex(items[i].Message.FieldPD);
                    pd.InnerText = Hex(items[i].Message.FieldINFO);
                }
            }
            finally
            {
                // The port is closed before the documents are saved, so a failed upload saves
                // nothing and leaves FileListRx unchanged.
                core.Close();
            }
            // Each filled document is saved under its original file name and tagged with the
            // device's ConfPwd.
            foreach (KeyValuePair<string, XmlDocument> document in documents)
            {
                string local = Path.Combine(folder, document.Key);
                document.Value.Save(local);
                operation.FileListRx.Add(new BTFileInfo(local, device.ConfPwd));
            }
        }

        /// <summary>Writes the session documents handed in (FileListTx) to the device.</summary>
        internal static void Download(ProtocolManager manager, ProtocolOperationInfo operation)
        {
            var controller = new SessionController();
            // Every file is parsed into a session before the port opens, so an unreadable document
            // fails without touching the device.
            Session[] sessions = operation.FileListTx.Select(f => controller.CreateSessionFromXml(File.ReadAllText(f.FullPath))).ToArray();
            PelsarioCore core = Open(manager, operation);
            try
            {
                var downloader = new Downloader(sessions);
                var errors = new List<string>();
                int settled = 0;
                bool completed = false;
                // A completed session counts as settled, and one whose message ends with NACK also
                // adds an error; every state message is reported to the manager outside the lock.
                downloader.OnDownloadState += (state, info, message) =>
                {
                    lock (errors)
                    {
                        if (state == Downloader.DownloadState.SessionCompleted)
                        {
                            settled++;
                            if (message.EndsWith("with NACK"))
                                errors.Add("the device refused session " + info.Name);
                        }
                        else if (state == Downloader.DownloadState.Completed)
                            completed = true;
                    }
                    manager.Report(message);
                };
                // Session errors are settled like completed sessions, while other errors add an
                // error with nothing settled, which ends the wait below early.
                downloader.OnDownloadError += (downloadError, info, message, detail) =>
                {
                    lock (errors)
                    {
                        if (downloadError == Downloader.DownloadError.SessionError)
                            settled++;
                        errors.Add(downloadError + " " + (info != null ? info.Name + " " : "") + detail);
                    }
                };
                downloader.Execute(ref core);

                // the events come on the thread pool in no fixed order: wait for the end and for each session's outcome
                int deadline = Environment.TickCount + operation.Timeout * (sessions.Length + 1);
                // The deadline is Timeout × (sessions + 1): 5000 ms and 3 sessions give 20000 ms,
                // checked every 50 ms.
                while (true)
                {
                    lock (errors)
                    {
                        // Stops once completion is reported and every session has settled, or as
                        // soon as an error is not tied to a session; with 2 sessions, a lone
                        // non-session error gives 1 error against 0 settled and stops at once.
                        if (completed && settled == sessions.Length || errors.Count > settled)
                            break;
                    }
                    if (Environment.TickCount > deadline)
                        throw new BTException(BTException.glcErrInvalDevConfigParam, "The device does not answer");
                    Thread.Sleep(50);
                }
                lock (errors)
                {
                    // Any recorded error, a NACK included, fails the whole download with all the
                    // messages joined.
                    if (errors.Count > 0)
                        throw new BTException(BTException.glcErrInvalDevConfigParam, "Download failed: " + string.Join("; ", errors));
                }
            }
            finally
            {
                core.Close();
            }
        }

        /// <summary>Asks the device its firmware version.</summary>
        internal static DeviceInformations GetDeviceInfo(ProtocolManager manager, ProtocolOperationInfo operation)
        {
            PelsarioCore core = Open(manager, operation);
            try
            {
                var controller = new SessionController();
                // One session sends the version request and expects its response, and the wait
                // allows twice the operation timeout.
                Session session = controller.CreateSession("DeviceInfo");
                session.AddCommand(new AskFwVersion(), SessionItem.DirectionType.Output);
                session.AddCommand(new ResponseFwVersion(), SessionItem.DirectionType.Input);
                Session result = null;
                string error = null;
                var done = new ManualResetEvent(false);
                controller.OnSessionResult += s =>
                {
                    result = s;
                    done.Set();
                };
                controller.OnSessionError += e =>
                {
                    error = e.ToString();
                    done.Set();
                };
                controller.Execute(session);
                if (!done.WaitOne(operation.Timeout * 2))
                    throw new BTException(BTException.glcErrInvalDevConfigParam, "The device does not answer");
                controller.Close(session);
                // An error callback and a result not marked ExecuteOk both fail with the same
                // message, with the error text added when there is one.
                if (error != null || !result.ExecuteOk)
                    throw new BTException(BTException.glcErrInvalDevConfigParam, "The device gives no information" + (error != null ? " (" + error + ")" : ""));

                byte[] version = new SessionHelper().GetSessionItem(result)[0].Message.FieldINFO;
                // The version is the first three INFO bytes of the first session item as decimal
                // numbers, so bytes 1, 4, 12 read as 1.4.12.
                return new DeviceInformations { FirmwareVersion = string.Join(".", version.Take(3)) };
            }
            finally
            {
                core.Close();
            }
        }

        #endregion

        #region Helpers

        /// <summary>
        /// Opens COM&lt;n&gt; for the provider's port number n, using the operation timeout as the
        /// serial timeout; a refused open throws, and the caller must close any core returned.
        /// </summary>
        private static PelsarioCore Open(ProtocolManager manager, ProtocolOperationInfo operation)
        {
            string port = "COM" + manager.CurrentProtocolProvider.ComPortNum;
            PelsarioCore core = CoreFactory.GetCore();
            core.SetupConfiguration("<serial timeout=\"" + operation.Timeout + "\"/>");
            if (!core.Open(port, false))
                throw new BTException(BTException.glcErrInvalDevConfigParam, "Cannot open " + port);
            return core;
        }

        /// <summary>
        /// Reads two hex digits per byte, so 0A1B gives 0A and 1B; an odd trailing digit is dropped
        /// and non-hex text throws.
        /// </summary>
        private static byte[] Hex(string text)
        {
            return Enumerable.Range(0, text.Length / 2).Select(i => Convert.ToByte(text.Substring(2 * i, 2), 16)).ToArray();
        }

        /// <summary>
        /// Writes each byte as two uppercase hex digits; null gives an empty string.
        /// </summary>
        private static string Hex(byte[] bytes)
        {
            return bytes == null ? string.Empty : string.Concat(bytes.Select(b => b.ToString("X2")));
        }

        #endregion
    }
}
