/*
 * Wraps a Janus GridEX that subscribes to its own events in the constructor and re-raises each one
 * as an internal event. Where a handler needs more context, it adds the current row, that row's
 * GridEntity or GridCellEntity, or the current column. A forwarder raises its event only when a
 * listener exists and, for the row-based events, when GetRow returns a row; otherwise it does
 * nothing. Columns are managed on the root table only, and DoDispose detaches all eight handlers
 * before disposing.
 */
using System;
using Janus.Windows.GridEX;
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.Gui.DynamicGrid.GridEx
{
    /// <summary>
    /// The grid of a dynamic node: each row holds its GridEntity in the hidden column "dynamic_entity";
    /// the grid's events are passed on with the row's entities
    /// </summary>
    internal class PMGrid : GridEX
    {
        internal event ColumnActionEventHandler PropertyButtonClicked;
        internal event CellUpdatedEventHandler CellHasUpdated;
        internal event RowFormattingEventHandler FormattingRowEvent;
        internal event GridManagerEditingCellEventHandler CellEditing;
        internal event UpdatingTheCellEventHandler CellUpdating;
        internal event CellActionEventHandler CellDoubleClicked;
        internal event EventHandler CurrentCellHasChanged;
        internal event EventHandler SelectionHasChanged;

        internal PMGrid()
        {
            EditMode = EditMode.EditOn;
            ColumnButtonClick += PMGrid_ColumnButtonClick;
            CellUpdated += PMGrid_CellUpdated;
            FormattingRow += PMGrid_FormattingRow;
            EditingCell += PMGrid_EditingCell;
            UpdatingCell += PMGrid_UpdatingCell;
            DoubleClick += PMGrid_DoubleClick;
            CurrentCellChanged += PMGrid_CurrentCellChanged;
            SelectionChanged += PMGrid_SelectionChanged;
        }

        private void PMGrid_ColumnButtonClick(object sender, ColumnActionEventArgs e)
        {
            if (PropertyButtonClicked != null)
            {
                PropertyButtonClicked(e.Column);
            }
        }

        private void PMGrid_CellUpdated(object sender, ColumnActionEventArgs e)
        {
            // If GetRow returns no row there is no entity to report, so the update is not
            // forwarded.
            GridEXRow row = GetRow();
            if (row == null || CellHasUpdated == null)
            {
                return;
            }
            GridEntity entity = DynamicGridUtility.GetGridEntity(row);
            // The new value is read back from the row's cell by column key and passed on as text,
            // so a null cell value becomes an empty string rather than null.
            object value = row.Cells[e.Column.Key].Value;
            CellHasUpdated(e, entity, value == null ? string.Empty : value.ToString());
        }

        private void PMGrid_FormattingRow(object sender, RowLoadEventArgs e)
        {
            if (FormattingRowEvent != null)
            {
                FormattingRowEvent(e);
            }
        }

        private void PMGrid_EditingCell(object sender, EditingCellEventArgs e)
        {
            GridEXRow row = GetRow();
            if (row != null && CellEditing != null)
            {
                CellEditing(e, row);
            }
        }

        private void PMGrid_UpdatingCell(object sender, UpdatingCellEventArgs e)
        {
            GridEXRow row = GetRow();
            if (row == null || CellUpdating == null)
            {
                return;
            }
            // The handler decides whether the value is accepted; a false return sets Cancel, so
            // the grid rejects the update.
            GridCellEntity cell = DynamicGridUtility.GetCellEntity(row, e.Column);
            string errorDescription;
            if (!CellUpdating(cell, e.Value, out errorDescription))
            {
                e.Cancel = true;
            }
        }

        private void PMGrid_DoubleClick(object sender, EventArgs e)
        {
            GridEXRow row = GetRow();
            // A double-click is forwarded only when there is both a current row and a current
            // column, so handlers always get a cell position.
            if (row != null && CurrentColumn != null && CellDoubleClicked != null)
            {
                CellDoubleClicked(row, CurrentColumn);
            }
        }

        private void PMGrid_CurrentCellChanged(object sender, EventArgs e)
        {
            if (CurrentCellHasChanged != null)
            {
                // The original event arguments pass through unchanged, with this grid as sender.
                CurrentCellHasChanged(this, e);
            }
        }

        private void PMGrid_SelectionChanged(object sender, EventArgs e)
        {
            if (SelectionHasChanged != null)
            {
                SelectionHasChanged(this, e);
            }
        }

        internal void ClearGrid()
        {
            // Removes the root table's columns; AddColumn and GetColumn work on the same
            // collection, looked up by column key.
            RootTable.Columns.Clear();
        }

        internal void AddColumn(GridEXColumn column)
        {
            RootTable.Columns.Add(column);
        }

        internal GridEXColumn GetColumn(string key)
        {
            return RootTable.Columns[key];
        }

        internal void DoDispose()
        {
            // Each handler the constructor attached is detached here, so none of the forwarders
            // runs once the grid is disposed.
            ColumnButtonClick -= PMGrid_ColumnButtonClick;
            CellUpdated -= PMGrid_CellUpdated;
            FormattingRow -= PMGrid_FormattingRow;
            EditingCell -= PMGrid_EditingCell;
            UpdatingCell -= PMGrid_UpdatingCell;
            DoubleClick -= PMGrid_DoubleClick;
            CurrentCellChanged -= PMGrid_CurrentCellChanged;
            SelectionChanged -= PMGrid_SelectionChanged;
            Dispose();
        }
    }
}
