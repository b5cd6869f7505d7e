/*
 * Declares a callback that reports the enabled state of the up and down arrows.
 */
namespace CalraVia.GalviVex.Gui.DynamicGrid.Managers
{
    internal delegate void ArrowEnabledChangedEventHandler(bool enableUp, bool enableDown);
}
