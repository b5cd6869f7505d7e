namespace CalraVia.GUI.CommonComponents.Misc
{
    /// <summary>
    /// Work that a ProgressForm runs in the background with the arguments it was given
    /// </summary>
    public delegate MyOperationResult BackgroundOperationDelegate(object[] args);
}
