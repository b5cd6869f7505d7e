namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// E' possibile visualizzare un nodo statico con un controllo tipo Grid od un PropertyGrid (switchare tra i due
    /// è transparente)
    /// </summary>
    internal enum NodeViewMode
    {
        PropertyGrid,
        Grid
    }
}
