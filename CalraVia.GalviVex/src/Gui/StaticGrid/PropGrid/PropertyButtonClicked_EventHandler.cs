/*
 * Declares a property grid button-click callback that carries a parameter id.
 */
using VisualHint.SmartPropertyGrid;

namespace CalraVia.GalviVex.Gui.StaticGrid.PropGrid
{
    internal delegate void PropertyButtonClicked_EventHandler(PropertyButtonClickedEventArgs e, string parameterId);
}
