namespace CalraVia.Core.Logging
{
    /// <summary>
    /// Where the components write their log
    /// </summary>
    public enum LogComponentLevels
    {
        TEXTBOX
    }
}
