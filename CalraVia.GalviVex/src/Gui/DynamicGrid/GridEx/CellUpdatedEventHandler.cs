using Janus.Windows.GridEX;
using CalraVia.GalviVex.Model;
namespace CalraVia.GalviVex.Gui.DynamicGrid.GridEx
{
    /// <summary>
    /// Evento lanciato al termine dell'editing di una cella
    /// </summary>
    /// <param name="e">Colonna modificata</param>
    internal delegate void CellUpdatedEventHandler(ColumnActionEventArgs e, GridEntity ntt, string value);
}
