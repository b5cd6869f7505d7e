/*
 * Declares a callback that receives the property grid's displayed-values-needed arguments.
 */
using VisualHint.SmartPropertyGrid;

namespace CalraVia.GalviVex.Gui.StaticGrid.PropGrid
{
    internal delegate void DisplayValuesNeeded_EventHandler(DisplayedValuesNeededEventArgs e);
}
