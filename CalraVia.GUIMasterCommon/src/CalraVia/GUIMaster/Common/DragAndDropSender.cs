namespace calravia.GUIMaster.Common
{
    /// <summary>
    /// Chi è che ha iniziato il processo di DragAndDrop
    /// </summary>
    public enum DragAndDropSender
    {
        Undefined,
        Searcher,
        DeviceSelector
    }
}
