namespace calravia.GUIMaster
{
    /// <summary>
    /// Sezione GUIMaster
    /// </summary>
    public enum GUIMasterPanes
    {
        Unknown,
        Searcher,
        Validator,
        Selector
    }
}
