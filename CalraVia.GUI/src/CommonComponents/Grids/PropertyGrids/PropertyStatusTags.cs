namespace CalraVia.GUI.CommonComponents.Grids.PropertyGrids
{
    /// <summary>
    /// Validity state shown by a property of a BTPropertyGrid
    /// </summary>
    public enum PropertyStatusTags
    {
        status_null,
        status_warning,
        status_wrong
    }
}
