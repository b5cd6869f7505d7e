/*
 * Runs a download and then an upload over one Core opened on the port given as the first argument.
 * Each step waits on a ManualResetEvent that its event handler sets. The XML is read once and used
 * twice: as the session to download and, through its frame name attributes, to choose which
 * Ask/Response pairs to upload. The exit code is 0 only when the upload handler delivered a
 * response session.
 */
using System;
using System.IO;
using System.Threading;
using System.Xml;
using Nit.Pelsario.Comm.Core;
using Nit.Pelsario.Comm.SessionManager;
using Nit.Pelsario.DownloadLib;
using Nit.Pelsario.UploadLib;

namespace PelsarioRoundTrip
{
    /// <summary>
    /// Example of a calling program: downloads a session XML to the device, then uploads the same
    /// frames back (AskX/ResponseX for each ExecuteX frame of the XML) and prints them.
    /// Usage: PelsarioRoundTrip &lt;port&gt; &lt;session.xml&gt; [buffer size]
    /// </summary>
    public static class Program
    {
        public static int Main(string[] args)
        {
            string xml = File.ReadAllText(args[1]);
            // Without a third argument the buffer size is 0 and is passed to the Downloader as is;
            // int.Parse throws on text that is not a number.
            int bufferSize = args.Length > 2 ? int.Parse(args[2]) : 0;
            Core core = CoreFactory.GetCore();
            // If Open fails, the program returns 1 before any download is tried.
            if (!core.Open(args[0], false))
            {
                Console.WriteLine("Cannot open " + args[0]);
                return 1;
            }

            ManualResetEvent downloaded = new ManualResetEvent(false);
            Downloader downloader = new Downloader(new[] { new SessionController().CreateSessionFromXml(xml) }, bufferSize);
            downloader.OnDownloadState += (state, info, message) =>
            {
                Console.WriteLine("Download {0}: {1}", state, message);
                if (state == Downloader.DownloadState.Completed)
                    downloaded.Set();
            };
            downloader.OnDownloadError += (error, info, message, detail) => Console.WriteLine("Download error {0}: {1} {2}", error, message, detail);
            downloader.Execute(ref core);
            // Waits at most 30 seconds for the Completed state; the program goes on to the upload
            // whether or not it arrived.
            downloaded.WaitOne(30000);

            Session responses = null;
            ManualResetEvent uploaded = new ManualResetEvent(false);
            // The Uploader works on the same Core, passed by ref, that the download used.
            Uploader uploader = new Uploader(new byte[] { 0x01 }, ref core);
            uploader.OnUploadResult += (error, additional, responseSession) =>
            {
                Console.WriteLine("Upload {0}: {1}", error, additional);
                // The handler hands the session back to Main; if it stays null, the exit code is
                // 1.
                responses = responseSession;
                uploaded.Set();
            };
            XmlDocument document = new XmlDocument();
            document.LoadXml(xml);
            // Every name attribute on a child of any frames element is checked; for example, name
            // ExecuteTemp gives family Temp, so AskTemp is queued with ResponseTemp as its reply.
            foreach (XmlAttribute name in document.SelectNodes("//frames/*/@name"))
            {
                if (name.Value.StartsWith("Execute"))
                {
                    string family = name.Value.Substring("Execute".Length);
                    // index 0 where the ask takes one
                    uploader.AddUploadCommand("Ask" + family, new byte[] { 0, 0 }, "Response" + family, Uploader.UploadPolitic.UploadPunctual);
                }
            }
            uploader.Execute();
            uploaded.WaitOne(30000);

            if (responses != null)
            {
                // Only the Input items are printed, each with its message text and its FieldINFO
                // bytes as hyphenated hex pairs; a null FieldINFO prints as an empty string.
                foreach (SessionItem item in new SessionHelper().GetSessionItem(responses))
                    Console.WriteLine("{0}: {1}", item.Message.ToString(), BitConverter.ToString(item.Message.FieldINFO ?? new byte[0]));
            }
            // The Core is closed only on this path; the early return after a failed Open skips
            // this line.
            core.Close();
            return responses != null ? 0 : 1;
        }
    }
}
