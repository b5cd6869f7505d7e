/*
 * Static state shared by the validity module: the master and module string resources, the logger
 * and the theme parser. GetString resolves a key by passing it to
 * BTUtil.GetStringFromMultipleDictionary together with both resource managers. The managers and
 * the logger are static, so every caller in the process sees the same ones, and whoever sets them
 * last wins. The helper at the end uses GetString to build a localized error entry for a project
 * that failed validation.
 */
using System;
using System.Text;
using System.Windows;
using CalraVia.Core.Logging;
using CalraVia.Core.Resources;
using CalraVia.GUI.Template.v2;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.BTValidityManagerWpf.Utility
{
    class BTValidatorUtility
    {
        /// <summary>
        /// Passed to Logger as the application name whenever InitLogger creates a logger.
        /// </summary>
        public const string APPLICATION_NAME = "BTValidityManagerWpf";

        public static TxtResourceManager BTValidityManagerResourceManager
        {
            get { return _BTValidityManagerResourceManager; }
            set { _BTValidityManagerResourceManager = value; }
        }

        internal static TxtResourceManager Master
        {
            get { return _master; }
            set { _master = value; }
        }

        /// <summary>
        /// Both resource managers should already be assigned, which the ValidityManager constructor
        /// does, because each is passed through to the lookup as is.
        /// </summary>
        internal static String GetString(string key)
        {
            return CalraVia.Core.Utils.BTUtil.GetStringFromMultipleDictionary(key,
                _master, _BTValidityManagerResourceManager);
        }

        public static Logger MyLogger
        {
            get { return BTValidatorUtility._myLogger; }
            set { BTValidatorUtility._myLogger = value; }
        }

        /// <summary>
        /// Replaces any existing logger, and the new one is seen by every user of MyLogger.
        /// </summary>
        public static void InitLogger(string logOutputPath, int logLevel)
        {
            _myLogger = new Logger(logOutputPath, APPLICATION_NAME, logLevel);
        }

        public static BTThemeParser TP
        {
            get { return _tp; }
            set { _tp = value; }
        }

        private static TxtResourceManager _BTValidityManagerResourceManager;
        private static TxtResourceManager _master;
        private static Logger _myLogger;
        private static BTThemeParser _tp;

        /// <summary>
        /// The localized "err.ProjectNotValid" text is used as a format string with projectName as
        /// {0}. The item is an ERROR whose RaiseDoubleClick is false.
        /// </summary>
        internal static ValidityItem GetValidityItemForProjectNotValid(string projectName)
        {
            ValidityItem item = new ValidityItem()
            {
                ItemValidityDescription = String.Format(BTValidatorUtility.GetString("err.ProjectNotValid"),projectName),
                RaiseDoubleClick = false,
                Severity = Severity.ERROR
            };
            return item;
            
        }
    }
}
