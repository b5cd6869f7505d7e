using System.Collections.Generic;
using Janus.Windows.GridEX;

namespace CalraVia.GalviVex.Gui.DynamicGrid.Managers
{
    /// <summary>
    /// Evento lanciato quando si modificano le righe selezionate
    /// </summary>
    internal delegate void SelectedRowsChangedEventHandler(List<GridEXRow> selectedRows);
}
