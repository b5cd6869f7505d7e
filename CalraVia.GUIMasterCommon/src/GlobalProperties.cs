namespace CalraVia.GUIMasterCommon
{
    public class GlobalProperties
    {                
        public static int BtESUlog { get; set; }

        private static int _checkMode = (int) CheckModes.All;

        public static void SetCheckMode(CheckModes checkMode)
        {
            _checkMode = (int) checkMode;
        }

        public static int GetCheckMode()
        {
            return _checkMode;
        }

        private static int _expert = -1;

        public static void SetExpert(int expert)
        {
            _expert = expert;
        }

        public static int GetExpert()
        {
            return _expert;
        }


        #region DebugMode

        private static bool _debugMode = false;
        
        /// <summary>
        /// Set the startup debug mode.
        /// </summary>
        public static void SetDebugMode()
        {
            _debugMode = true;
        }

        /// <summary>
        /// Get the startup debug mode
        /// </summary>
        /// <returns> Returns true if the debug mode is set </returns>
        public static bool GetDebugMode()
        {
            return _debugMode;
        }

        #endregion

    }
}
