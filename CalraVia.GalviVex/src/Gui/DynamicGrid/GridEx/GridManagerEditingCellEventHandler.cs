using Janus.Windows.GridEX;
namespace CalraVia.GalviVex.Gui.DynamicGrid.GridEx
{
    /// <summary>
    /// Prototipo di evento lanciato dal grid manager all'inizio dell'editing di una cella
    /// </summary>
    /// <param name="e">Argomenti dell'evento</param>
    /// <param name="r">La riga, del grid manager,che sta per entrare in editing</param>
    internal delegate void GridManagerEditingCellEventHandler (EditingCellEventArgs e, GridEXRow r);
}
