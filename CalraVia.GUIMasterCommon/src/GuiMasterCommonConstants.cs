namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// Constants classes for useful constants
    /// </summary>
    public class GuiMasterCommonConstants
    {
        public const string CfgRestoreFolder = @"cfgRestore";
        public const string MHZFILENAME = "mhz.mhz";
        public const string DefaultProjectFolder = @"defaultProject";        
    }
}
