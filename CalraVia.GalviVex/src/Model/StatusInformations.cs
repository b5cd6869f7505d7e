using System.Collections.Generic;

namespace CalraVia.GalviVex.Model
{
    abstract class StatusInformations
    {
        internal abstract void Reset();
    }

    class PGStatusInformation : StatusInformations
    {
        internal PGStatusInformation()
        {
            Reset();
        }

        internal override void Reset()
        {
            // in questo caso non faccio niente perchè non ho
            // accessori della grid da inizializzare
        }
    }

    class GridStatusInformation : StatusInformations
    {
        internal PMTabPage SelectedTab { get; set; }
        internal List<GridEntity> SelectedItems { get; set; }


        // entità che quando è stata cliccata
        // sulla tabella
        internal GridCellEntity FocusedEntity { get; set; }

        internal GridStatusInformation()
        {
            SelectedItems = new List<GridEntity>();
            SelectedTab = null;
            FocusedEntity = null;
        }

        internal override void Reset()
        {
            SelectedTab = null;
            SelectedItems.Clear();
            FocusedEntity = null;
        }
    }

}
