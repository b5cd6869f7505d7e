/*
 * Declares the callback signature for an action on one grid cell.
 */
using Janus.Windows.GridEX;

namespace CalraVia.GalviVex.Gui.DynamicGrid.GridEx
{
    internal delegate void CellActionEventHandler(GridEXRow row, GridEXColumn column);
}
