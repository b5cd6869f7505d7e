using CalraVia.Core.Logging;

namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// Manage the log file
    /// </summary>
    public class LogManager
    {
        private static Logger _myLogger;

        /// <summary>
        /// Create a logging class
        /// </summary>
        public static Logger MyLogger
        {
            get { return _myLogger; }
            set { _myLogger = value; }
        }

        #region Public Static Methods

        /// <summary>
        /// Create a logger with the default parameters
        /// </summary>
        public static void CreateLogFile()
        {
            _myLogger = new Logger();
        }

        /// <summary>
        /// Create a log file
        /// </summary>
        /// <param name="level">Log Level</param>
        /// <param name="swName">SubApplication of that log</param>
        public static void CreateLogFile(int level, string swName)
        {
            _myLogger = new Logger(AppFolderManager.GetFolder(FolderTypes.LogFolder), swName, level);
        }

        /// <summary>
        /// Set the log file parameters
        /// </summary>
        /// <param name="productName">The Application name</param>
        /// <param name="path">The log file path</param>
        public static void SetLogFileParams(string productName, string path)
        {
            _myLogger.SetLogFileParams(productName, path);
        }

        /// <summary>
        /// Log an exception
        /// </summary>
        /// <param name="ex">The exception to log</param>
        /// <param name="location">The location of that log</param>
        public static void LogException(System.Exception ex, string location)
        {
            _myLogger.LogException(location, ex);
        }

        /// <summary>
        /// Log a message
        /// </summary>
        /// <param name="data">Datas to log</param>
        public static void Log(string data)
        {
            _myLogger.Log(data);
        }

        public static void Log(string data, object arg)
        {
            _myLogger.Log(data, arg);
        }

        public static void Log(string data, object arg1, object arg2)
        {
            _myLogger.Log(data, new object[] { arg1, arg2 });
        }

        public static void Log(string data, object[] args)
        {
            _myLogger.Log(data, args);
        }

        /// <summary>
        /// Get the log level
        /// </summary>
        /// <returns></returns>
        public static int GetLogLevel()
        {
            return _myLogger.GetLevel();
        }

        /// <summary>
        /// Set The log level
        /// </summary>
        /// <param name="level"></param>
        public static void SetLogLevel(int level)
        {
            _myLogger.SetLevel(level);
        }

        #endregion
    }
}
