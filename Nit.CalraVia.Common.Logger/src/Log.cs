/*
 * Writes timestamped lines to one shared append-mode log file; the writer lives in a static field
 * guarded by a lock.
 */
using System;
using System.IO;

namespace Nit.CalraVia.Common.Logger
{
    /// <summary>
    /// The communication libraries' log: after <see cref="Open"/> every message goes, with its time,
    /// to <c>&lt;application&gt;.log</c> beside the program, until <see cref="Close"/>.
    /// </summary>
    public static class Log
    {
        private static readonly object _lock = new object();
        private static StreamWriter _writer;

        public static void Open(string application, int major, int minor, int build)
        {
            lock (_lock)
            {
                // A second Open keeps the first writer but still logs its own version line.
                if (_writer == null)
                    _writer = new StreamWriter(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, application + ".log"), true) { AutoFlush = true };
            }
            WriteMessage(application, "Open", string.Format("Version {0}.{1}.{2}", major, minor, build));
        }

        public static void Close()
        {
            lock (_lock)
            {
                if (_writer != null)
                    _writer.Dispose();
                // Clearing the writer lets a later Open start it again.
                _writer = null;
            }
        }

        public static void WriteMessage(string source, string method, string text)
        {
            lock (_lock)
            {
                // Messages before Open or after Close are dropped without error; a line looks like
                // "2000-01-01 12:00:00.000 source method: text".
                if (_writer != null)
                    _writer.WriteLine("{0:yyyy-MM-dd HH:mm:ss.fff} {1} {2}: {3}", DateTime.Now, source, method, text);
            }
        }

        public static void WriteMessage(string source, string method, string text, string detail)
        {
            WriteMessage(source, method, text + " " + detail);
        }
    }
}
