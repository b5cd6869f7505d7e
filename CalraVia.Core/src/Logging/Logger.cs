using System;
using System.IO;

namespace CalraVia.Core.Logging
{
    /// <summary>
    /// Writes the application log file. Level 0 logs nothing; any higher level writes
    /// every message to &lt;folder&gt;/&lt;software name&gt;.log
    /// </summary>
    public class Logger
    {
        #region LogLevelType

        /// <summary>
        /// Log levels; the higher the value, the more is logged (0 = no log).
        /// The providers name the same levels in different ways.
        /// </summary>
        public enum LogLevelType
        {
            ERROR = 1,
            WARNING = 2,
            INFO = 3,
            DEBUG = 4,
            VERBOSE = 5,

            Error = ERROR,
            Info = INFO,
            Debug = DEBUG,

            LEVEL_FATAL = ERROR,
            LEVEL_DEBUG = DEBUG,
            LEVEL_TRACE = VERBOSE
        }

        #endregion

        #region Fields

        private readonly object _lock = new object();
        private int _level;
        private string _swName;
        private string _folder;

        #endregion

        #region Constructors

        /// <summary>
        /// A logger that logs nothing until a level and a file are set
        /// </summary>
        public Logger()
        {
        }

        /// <summary>
        /// A logger writing to &lt;folder&gt;/&lt;swName&gt;.log when level is above 0
        /// </summary>
        public Logger(string folder, string swName, int level)
        {
            _folder = folder;
            _swName = swName;
            _level = level;
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Set the name and the folder of the log file
        /// </summary>
        public void SetLogFileParams(string productName, string path)
        {
            lock (_lock)
            {
                _swName = productName;
                _folder = path;
            }
        }

        public int GetLevel()
        {
            return _level;
        }

        public void SetLevel(int level)
        {
            _level = level;
        }

        public void Log(string data)
        {
            Write(data);
        }

        public void Log(string data, object arg)
        {
            if (_level > 0)
            {
                Write(String.Format(data, arg));
            }
        }

        public void Log(string data, object[] args)
        {
            if (_level > 0)
            {
                Write(String.Format(data, args));
            }
        }

        public void LogException(string location, Exception ex)
        {
            if (_level > 0)
            {
                Write(String.Format("{0} {1}", location, ex));
            }
        }

        #endregion

        #region Private Methods

        private void Write(string text)
        {
            if (_level <= 0 || String.IsNullOrEmpty(_folder) || String.IsNullOrEmpty(_swName))
            {
                return;
            }

            lock (_lock)
            {
                Directory.CreateDirectory(_folder);
                File.AppendAllText(Path.Combine(_folder, _swName + ".log"),
                    String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1}{2}", DateTime.Now, text, Environment.NewLine));
            }
        }

        #endregion
    }
}
