/*
 * Declares a cell-update callback that returns a bool and an out error description.
 */
using CalraVia.GalviVex.Model;
namespace CalraVia.GalviVex.Gui.DynamicGrid.GridEx
{
    internal delegate bool UpdatingTheCellEventHandler(GridCellEntity nttColumn, object value, out string errorDescription);
}
