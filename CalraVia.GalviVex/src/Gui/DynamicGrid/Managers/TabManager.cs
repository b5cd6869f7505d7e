using DevComponents.DotNetBar;

namespace CalraVia.GalviVex.Gui.DynamicGrid.Managers
{
    /// <summary>
    /// L'evento lanciato dal Tab manager
    /// </summary>
    internal delegate void TabManagerPageMovedEventHandler(TabStripTabMovedEventArgs e);
    internal delegate void TabManagerEventHandler();
}
