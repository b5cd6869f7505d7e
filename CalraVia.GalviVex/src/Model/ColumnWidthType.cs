namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Tipo di unità usata per definire la width delle colonne nel DCDManager
    /// </summary>
    internal enum ColumnWidthType
    {
        Fixed,
        Percentuage,
        Auto
    }
}
