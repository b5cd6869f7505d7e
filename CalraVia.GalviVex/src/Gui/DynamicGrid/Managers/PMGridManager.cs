using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.Windows.Forms;
using Janus.Windows.GridEX;
using CalraVia.GalviVex.Model;
using CalraVia.GalviVex.Gui.DynamicGrid.GridEx;

namespace CalraVia.GalviVex.Gui.DynamicGrid.Managers
{
    /// <summary>
    /// Classe che contiene la logica per l'inizializzazione di PMGrid.
    /// </summary>
    internal class PMGridManager
    {
        /// <summary>
        /// L'evento sarà invocato per indicare se i pulsanti di salita e di discesa devono essere abilitati,
        /// in base alle righe selezionate.
        /// <param name="arrowDownEnabled">Se true il pulsante di discesa deve essere abilitato.</param>
        /// <param name="arrowUpEnabled">Se true il pulsante di salita deve essere abilitato.</param>
        /// </summary>
        internal event ArrowEnabledChangedEventHandler ArrowEnabledChanged;
        /// <summary>
        /// L'evento sarà invocato nel momento in qui vengono intercettati l'evento di changed sul commment panel
        /// per quanto riguarda il PMGrid.
        /// </summary>
        internal event EventHandler CommentPanelChanged;
        internal event CellActionEventHandler PropertyButtonClick;
        /// <summary>
        /// L'avvento sarà invocato nel momento in cui l'utente ha eseguito l'edit di una cella. L'evento viene 
        /// fatto risalire dall'evento interno alla griglia.
        /// </summary>
        internal event CellActionEventHandler CellEdited;
        /// <summary>
        /// L'evento sarà invocato nel momento in cui viene aggiornato il valore di una cella.
        /// </summary>
        internal event CellUpdatedEventHandler CellUpdated;
        /// <summary>
        /// L'evento sarà invocato quando l'utente fa doppio clik su una cella.
        /// </summary>
        internal event EventHandler CellDoubleClicked;
        /// <summary>
        /// L'evento sarà invocato quando una colonna della griglia viene ridimensionata.
        /// </summary>
        internal event EventHandler ColumnResized;
        /// <summary>
        /// L'evento sarà invocato quando la dimesione della griglia varia.
        /// </summary>
        internal event EventHandler GridSizeChanged;
        /// <summary>
        /// L'evento sarà invocato quando viene innescato l'evento di CellUpdating della Griglia.
        /// </summary>
        internal event UpdatingTheCellEventHandler CellUpdating;
        /// <summary>
        /// L'evento sarà invocato quando le righe selezionate cambiano.
        /// </summary>
        internal event SelectedRowsChangedEventHandler SelectedRowsChanged;
        /// <summary>
        /// L'evento sarà invocato quando la cella corrente cambia.
        /// </summary>
        internal event CellActionEventHandler CurrentCellChanged;
        /// <summary>
        /// L'evento sarà invocato quando deve essere loggato un messagio sulle procedure.
        /// </summary>
        internal event LogRequiredEventHandler LogRequired;
        /// <summary>
        /// L'evento sarà invocato quando viene loggata un'eccezione.
        /// </summary>
        internal event LogExceptionRequiredEventHandler LogExceptionRequired;
        private PGImagesContainer _imgContainer;
        private readonly Color errorBackColor = Color.FromArgb(255, 0, 0);
        private readonly Color errorSelectedBackColor = Color.FromArgb(255, 69, 0);
        private readonly Color warningBackColor = Color.FromArgb(255, 127, 0);
        private readonly Color warningSelectedBackColor = Color.FromArgb(255, 130, 71);
        private readonly Color normalSelectedBackColor = Color.FromArgb(245, 245, 245);
        private readonly Color normalBackColor = Color.FromArgb(220, 220, 220);
        private readonly Color disabledBackColor = Color.DarkGray;
        private readonly Color enabledBackColor = Color.WhiteSmoke;
        private readonly Color disabledTextColor = Color.WhiteSmoke;
        private GridEXFormatStyle errorRowFormat;
        private GridEXFormatStyle errorSelectedRowFormat;
        private GridEXFormatStyle warningRowFormat;
        private GridEXFormatStyle warningSelectedRowFormat;
        private GridEXFormatStyle normalSelectedRowFormat;
        private GridEXFormatStyle normalRowFormat;
        private GridEXFormatStyle disabledFormatStyle;
        private PMGrid _gridInstance;
        private bool _raiseSelectionChangedEvent = true;
        private bool _raiseCurrentCellChanged = true;

        /// <summary>
        /// Restituisce l'istanza di PMGrid gestita.
        /// </summary>
        internal PMGrid Grid
        {
            get
            {
                return _gridInstance;
            }
        }

        internal PMGridManager(PGImagesContainer imgContainer)
        {
            _imgContainer = imgContainer;
            _gridInstance = new PMGrid();
            _gridInstance.BoundMode = Janus.Windows.GridEX.BoundMode.Unbound;
            _gridInstance.Tag = "gridEx";
            _gridInstance.Dock = DockStyle.Fill;
            errorRowFormat = new GridEXFormatStyle();
            errorRowFormat.BackColor = errorBackColor;
            errorSelectedRowFormat = new GridEXFormatStyle();
            errorSelectedRowFormat.BackColor = errorSelectedBackColor;
            warningRowFormat = new GridEXFormatStyle();
            warningRowFormat.BackColor = warningBackColor;
            warningSelectedRowFormat = new GridEXFormatStyle();
            warningSelectedRowFormat.BackColor = warningSelectedBackColor;
            normalRowFormat = new GridEXFormatStyle();
            normalSelectedRowFormat = new GridEXFormatStyle();
            normalRowFormat.BackColor = normalBackColor;
            normalSelectedRowFormat.BackColor = normalSelectedBackColor;
            disabledFormatStyle = new GridEXFormatStyle();
            disabledFormatStyle.BackColor = disabledBackColor;
            disabledFormatStyle.ForeColor = disabledTextColor;
            AssignEventHandler();
        }

        internal void Dispose()
        {
            UnAssignEventHandlers();
            if (_gridInstance != null)
            {
                _gridInstance.DoDispose();
                _gridInstance = null;
            }
        }

        /// <summary>
        /// Metodo che attacca gli eventi a PMGrid.
        /// </summary>
        private void AssignEventHandler()
        {
            _gridInstance.CellEdited += new Janus.Windows.GridEX.ColumnActionEventHandler(_gridInstance_CellEdited);
            _gridInstance.PropertyButtonClicked += new CalraVia.GalviVex.Gui.DynamicGrid.GridEx.ColumnActionEventHandler(_gridInstance_PropertyButtonClickedEvent);
            _gridInstance.CellHasUpdated += new CellUpdatedEventHandler(_gridInstance_CellUpdated);
            _gridInstance.FormattingRowEvent += new RowFormattingEventHandler(_gridInstance_FormattingRow);
            _gridInstance.CellEditing += new GridManagerEditingCellEventHandler(_gridInstance_EditingCell);
            _gridInstance.CellUpdating += new UpdatingTheCellEventHandler(_gridInstance_CellUpdating);
            _gridInstance.CellDoubleClicked += new CellActionEventHandler(_gridInstance_CellDoubleClicked);
            _gridInstance.CurrentCellHasChanged += new EventHandler(_gridInstance_CurrentCellHasChanged);
            _gridInstance.ColumnHeaderClick += new Janus.Windows.GridEX.ColumnActionEventHandler(_gridInstance_ColumnHeaderClick);
            _gridInstance.SelectionHasChanged += new EventHandler(_gridInstance_SelectionHasChanged);
            _gridInstance.SizingColumn += new Janus.Windows.GridEX.SizingColumnEventHandler(_gridInstance_SizingColumn);
            _gridInstance.SizeChanged += new EventHandler(_gridInstance_SizeChanged);
        }

        /// <summary>
        /// Metodo che disattacca gli eventi da PMGrid.
        /// </summary>
        private void UnAssignEventHandlers()
        {
            if (_gridInstance == null)
            {
                return;
            }
            _gridInstance.CellEdited -= new Janus.Windows.GridEX.ColumnActionEventHandler(_gridInstance_CellEdited);
            _gridInstance.PropertyButtonClicked -= new CalraVia.GalviVex.Gui.DynamicGrid.GridEx.ColumnActionEventHandler(_gridInstance_PropertyButtonClickedEvent);
            _gridInstance.CellHasUpdated -= new CellUpdatedEventHandler(_gridInstance_CellUpdated);
            _gridInstance.FormattingRowEvent -= new RowFormattingEventHandler(_gridInstance_FormattingRow);
            _gridInstance.CellEditing -= new GridManagerEditingCellEventHandler(_gridInstance_EditingCell);
            _gridInstance.CellUpdating -= new UpdatingTheCellEventHandler(_gridInstance_CellUpdating);
            _gridInstance.CellDoubleClicked -= new CellActionEventHandler(_gridInstance_CellDoubleClicked);
            _gridInstance.CurrentCellHasChanged -= new EventHandler(_gridInstance_CurrentCellHasChanged);
            _gridInstance.SelectionHasChanged -= new EventHandler(_gridInstance_SelectionHasChanged);
            _gridInstance.ColumnHeaderClick -= new Janus.Windows.GridEX.ColumnActionEventHandler(_gridInstance_ColumnHeaderClick);
        }

        private void _gridInstance_PropertyButtonClickedEvent(GridEXColumn theColumn)
        {
            GridEXRow row = _gridInstance.GetRow();
            if (row == null || row.RowType != RowType.Record)
            {
                return;
            }
            if (PropertyButtonClick != null)
            {
                PropertyButtonClick(row, theColumn);
            }
        }

        private void _gridInstance_SizeChanged(object sender, EventArgs e)
        {
            if (GridSizeChanged != null)
            {
                GridSizeChanged(sender, e);
            }
        }

        private void _gridInstance_SizingColumn(object sender, SizingColumnEventArgs e)
        {
            #region  Memorizzo la nuova larghezza
            e.Column.Width = e.ProposedWidth;
            #endregion

            if (ColumnResized != null)
            {
                ColumnResized(sender, e);
            }
        }

        private void _gridInstance_SelectionHasChanged(object sender, EventArgs e)
        {
            if (!_raiseSelectionChangedEvent)
            {
                return;
            }
            #region Evento SelectedRowsChanged

            List<GridEXRow> rows = DynamicGridUtility.GetRowsFromItemCollection(_gridInstance.SelectedItems);
            RaiseSelectionChangedEvent(rows);
            #endregion

            #region Formattazione riga selezionata
            FormatGrid();
            #endregion

            #region Evento ArrowEnabledChange
            RaiseArrowEnabledChanged(rows);
            #endregion
        }

        private void RaiseSelectionChangedEvent()
        {
            RaiseSelectionChangedEvent(DynamicGridUtility.GetRowsFromItemCollection(_gridInstance.SelectedItems));
        }

        private void RaiseSelectionChangedEvent(List<GridEXRow> selectedRows)
        {
            if (!_raiseSelectionChangedEvent)
            {
                return;
            }
            if (SelectedRowsChanged != null)
            {
                SelectedRowsChanged(selectedRows);
            }
        }

        private void _gridInstance_ColumnHeaderClick(object sender, ColumnActionEventArgs e)
        {
            RaiseCommentPanelChanged(e, e.Column);
        }

        private void _gridInstance_CurrentCellHasChanged(object sender, EventArgs e)
        {
            FormatGrid();
            RaiseCommentPanelChanged(e, _gridInstance.CurrentColumn);

            #region Custom Cell Update Detect Event
            RaiseCurrentCellHasChanged();
            #endregion
        }

        private void _gridInstance_EditingCell(Janus.Windows.GridEX.EditingCellEventArgs e, GridEXRow r)
        {
            try
            {
                #region Recupero il dynamic pm node dalla riga
                GridEntity entity = DynamicGridUtility.GetGridEntity(r);
                #endregion

                if (entity != null)
                {
                    #region Recupero il dynamic pm node relativo alla colonna
                    GridCellEntity ntt = entity.GetEntityByColumnKey(e.Column.Key);
                    #endregion
                    if (ntt != null)
                    {
                        #region Valuto l'execute
                        e.Cancel = !(ntt.Enabled);
                        #endregion
                    }
                }
            }
            catch (Exception ex)
            {
                LogException("[PMGridManager][_gridInstance_EditingCell]", ex);
            }
        }

        private void _gridInstance_CellUpdated(ColumnActionEventArgs e, GridEntity ntt, string value)
        {
            if (CellUpdated != null)
            {
                CellUpdated(e, ntt, value);
            }
        }

        private bool _gridInstance_CellUpdating(GridCellEntity nttColumn, object value, out string errorDescription)
        {
            if (CellUpdating != null)
            {
                return CellUpdating(nttColumn, value, out errorDescription);
            }

            throw new Exception("");
        }

        private void _gridInstance_CellDoubleClicked(Janus.Windows.GridEX.GridEXRow row, Janus.Windows.GridEX.GridEXColumn column)
        {
            try
            {
                GridCellEntity entity = DynamicGridUtility.GetCellEntity(row, column);
                if (CellDoubleClicked != null)
                {
                    CellDoubleClicked(entity, null);
                }
            }
            catch (Exception ex)
            {
                LogException("[PMGridManager][_gridInstance_CellDoubleClicked]", ex);
            }
        }

        private void _gridInstance_FormattingRow(Janus.Windows.GridEX.RowLoadEventArgs e)
        {
            FormatRow(e.Row);
        }

        private void _gridInstance_CellEdited(object sender, Janus.Windows.GridEX.ColumnActionEventArgs e)
        {
            if(_gridInstance.SelectedItems[0] == null)
            {
                return;
            }

            GridEXRow row = _gridInstance.SelectedItems[0].GetRow();
            GridEXColumn column = e.Column;
            if (CellEdited != null)
            {
                CellEdited(row, column);
            }
        }

        internal int GetColumnWidth(string columnKey)
        {
            GridEXColumn col = _gridInstance.GetColumn(columnKey);
            return _gridInstance.GetColumn(columnKey).Width;
        }

        internal void SetColumnWidth(string columnKey, int width)
        {
            GridEXColumn column = _gridInstance.GetColumn(columnKey);

            if (column != null)
            {
                column.Width = width;
            }
        }

        internal int GetGridWidth()
        {
            return _gridInstance.Width;
        }

        internal void Refresh()
        {
            _gridInstance.Refresh();
        }

        /// <summary>
        /// Imposata la dimensione delle colonne
        /// </summary>
        internal void SetColumnsWidth(DynamicNode node)
        {
            node.EntityModel.ColumnList.ForEach(columnModel =>
            {
                SetColumnWidth(columnModel.ColumnKey, columnModel.ColumnWidth);
            });
        }

        /// <summary>
        /// Inizializza le colonne della griglie con i dati presenti all'interno del DynamicPMNode
        /// che gli viene passato come parametro.
        /// </summary>
        /// <param name="node">Il dynamic node contenente tutte le informazioni 
        /// sulle colonne.</param>
        internal void InitColumns(DynamicNode node)
        {
            _gridInstance.ClearGrid();
            _gridInstance.ImageList = _imgContainer.GetImageList(node.EntityModel.GetImagesId());
            node.EntityModel.ColumnList.ForEach(columnModel =>
            {
                _gridInstance.AddColumn(DynamicGridUtility.CreateColumn(columnModel));
            });
            GridEXColumn entityIdCol = new GridEXColumn("dynamic_entity_id");
            entityIdCol.Visible = false;
            _gridInstance.AddColumn(entityIdCol);
            GridEXColumn entityCol = new GridEXColumn("dynamic_entity");
            entityCol.Visible = false;
            _gridInstance.AddColumn(entityCol);
            _gridInstance.Refresh();
        }

        /// <summary>
        /// Imposata la larghezza delle colonne
        /// </summary>
        internal void CalculateColumnWidth(GridEntityModel model)
        {
            if (!model.AreColumnWidthInited)
            {
                int columnsWidth = 0;
                int usedWidth = 0;

                model.ColumnList.ForEach(columnModel => 
                {
                    switch (columnModel.WidthType)
                    {
                        case ColumnWidthType.Auto:
                            GridEXColumn col = _gridInstance.GetColumn(columnModel.ColumnKey);
                            if (col != null)
                            {
                                col.AutoSize();
                                columnModel.ColumnWidth = col.Width;
                                usedWidth += columnModel.ColumnWidth;
                            }
                            break;
                        case ColumnWidthType.Fixed:
                            usedWidth += columnModel.ColumnWidth;
                            break;
                    }
                });

                columnsWidth = this.GetGridWidth() - usedWidth;
                foreach (GridCellEntityModel columnModel in model.ColumnList)
                {
                    if (columnModel.WidthType == ColumnWidthType.Percentuage)
                    {
                        columnModel.ColumnWidth = ((columnsWidth * columnModel.DefaultColumnWidth) / 100);
                    }
                }
                model.AreColumnWidthInited = true;
            }
        }

        /// <summary>
        /// Ripulisce la griglia.
        /// Questo tochiaramento non ripulisce le colonne.
        /// </summary>
        internal void ResetGrid()
        {
            _gridInstance.ClearItems();
        }

        /// <summary>
        /// Metodo che inizializza le colonne, aggiunge le righe e seleziona il parametro 
        /// all'interno del DynamicPMNode.
        /// | Colonne | Righe |
        /// <param name="selNode">Il nodo contenente le colonne e le righe da inserire
        /// all'interno della griglia.</param>
        /// </summary>
        internal void Draw(DynamicNode selNode)
        {
            EnableEvents(false);
            try
            {
                #region Ridisegno la griglia
                _gridInstance.SuspendLayout();
                ResetGrid();
                InitColumns(selNode);
                AddEntitiesToGrid(selNode.GetEntitiesToDisplay());
                SetCurrentCell(selNode.GetFocusedEntity());
                SetSelectedRows(selNode.GetSelectedEntities());
                FormatGrid();
                List<GridEXRow> selRows = DynamicGridUtility.GetRowsFromItemCollection(_gridInstance.SelectedItems);
                RaiseArrowEnabledChanged(selRows);
                _gridInstance.ResumeLayout();
                _gridInstance.Focus();
                #endregion
            }
            catch (Exception e)
            {
                LogException("[PMGridManager][Draw]", e);
                throw e;
            }
            finally
            {
                EnableEvents(true);
                RaiseSelectionChangedEvent();
            }
        }

        /// <summary>
        /// Restituisce la riga successiva a quella che viene passata come parametro.
        /// </summary>
        /// <param name="currentRow">LA riga corrente.</param>
        /// <returns>Restituisce la riga successiva alla corrente.Ritorna null nel caso 
        /// non ci siano righe successive.</returns>
        internal GridEXRow GetNextRow(GridEXRow currentRow)
        {
            GridEXRow[] rows = _gridInstance.GetDataRows(); 
            if (currentRow.RowIndex + 1 >= rows.Length)
            {
                return null;
            }
            return rows[currentRow.RowIndex + 1];
        }

        /// <summary>
        /// Restituisce la riga precedente a quella che viene passata come parametro.
        /// </summary>
        /// <param name="currentRow">LA riga corrente.</param>
        /// <returns>Restituisce la riga precedte alla corrente.Ritorna null nel caso 
        /// non ci siano righe precedenti.</returns>
        internal GridEXRow GetPreviousRow(GridEXRow currentRow)
        {
            GridEXRow[] rows = _gridInstance.GetDataRows();
            if (currentRow.RowIndex - 1 < 0 || currentRow.RowIndex - 1 >= rows.Length)
            {
                return null;
            }
            return rows[currentRow.RowIndex - 1];
        }
        /// <summary>
        /// Restituisce la riga corrente all'interno della griglia.
        /// </summary>
        /// <returns>La riga corrente. Nel caso di errori o non rappresenta una riga valoida
        /// ritorna null.</returns>
        internal GridEXRow GetCurrentRow()
        {
            return _gridInstance.GetRow();
        }

        /// <summary>
        /// Restituisce lista di righe selezionate all'interno della griglia.
        /// </summary>
        /// <returns>La lista delle righe selezionate.</returns>
        internal List<GridEXRow> GetSelectedRows()
        {
            return DynamicGridUtility.GetRowsFromItemCollection(_gridInstance.SelectedItems);
        }

        /// <summary>
        /// Imposta le righe selezionate.
        /// </summary>
        /// <param name="ntts">I nodi da selezionare.</param>
        internal void SetSelectedRows(List<GridEntity> ntts)
        {
            ntts.ForEach(ntt =>
            {
                SetSelectedRow(GetRowFromEntity(ntt));
            });
        }

        /// <summary>
        /// Imposta la riga selezionata.
        /// </summary>
        /// <param name="ntt">Il nodo da selezionare.</param>
        internal void SetSelectedRow(GridEntity ntt)
        {
            SetSelectedRow(GetRowFromEntity(ntt));
        }

        /// <summary>
        /// Imposta la riga selezionata.
        /// </summary>
        /// <param name="row">La riga da selezionare.</param>
        internal void SetSelectedRow(GridEXRow row)
        {
            if (row == null)
            {
                return;
            }
            _gridInstance.SelectedItems.Add(row.Position);
        }

        internal bool GetInvokeRequired()
        {
            return _gridInstance.InvokeRequired;
        }

        internal void SetEnabled(bool enabled)
        {
            if (!enabled)
            {
                _gridInstance.RowFormatStyle.BackColor = disabledBackColor;
            }
            else
            {
                _gridInstance.RowFormatStyle.BackColor = enabledBackColor;
            }
            _gridInstance.Enabled = enabled;
        }
        
        /// <summary>
        /// Recupero la riga relativa al dynamic node che gli viene passato come parametro.
        /// </summary>
        /// <param name="ntt">Il dynamic node del quale recuperare la riga relativa.</param>
        /// <returns>La riga relativa al dynamic node passato come parametro.</returns>
        internal GridEXRow GetRowFromEntity(GridEntity ntt)
        {
            foreach (GridEXRow row in _gridInstance.GetDataRows())
            {
                int id = -1;
                if (DynamicGridUtility.GetGridEntityId(row, out id))
                {
                    if (ntt.Id == id)
                    {
                        return row;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Aggiungi una lista di righe.
        /// </summary>
        /// <param name="nttList">La lista delle righe da aggiungere alla griglia.</param>
        internal void AddEntitiesToGrid(List<GridEntity> nttList)
        {
            foreach (GridEntity ntt in nttList.OrderBy(depNtt => depNtt.Order).ToList())
            {
                AddEntityToGrid(ntt);
            }
        }

        /// <summary>
        /// Imposta la cella corrente, ovvero viene fatto in modo che il focus sia visuale all'interno
        /// della cella.
        /// </summary>
        /// <param name="dynamicEntityColumn">La cella dentro la quale mettere il focus.</param>
        private void SetCurrentCell(GridCellEntity dynamicEntityColumn)
        {
            if (dynamicEntityColumn == null)
            {
                return;
            }
            GridEXCell cell = GetCellFromRelatedEntity(dynamicEntityColumn);
            if (cell != null)
            {
                _gridInstance.Row = cell.Row.Position;
                _gridInstance.Col = cell.Column.Position;
                _gridInstance.EditMode = EditMode.EditOn;
                if (_gridInstance.EditTextBox != null)
                {
                    _gridInstance.EditTextBox.SelectionStart = _gridInstance.EditTextBox.Text.Length;
                }
            }
        }

        /// <summary>
        /// Recupera la cella relativa alla cella del folder passata come parametro.
        /// </summary>
        /// <param name="dynamicEntityColumn">La cella di FolderColumnNode dal quale recuperare la cella 
        /// di LevGridDynamicEntityColumn.</param>
        /// <returns>La cella di LevGridDynamicEntityColumn.</returns>
        private GridEXCell GetCellFromRelatedEntity(GridCellEntity dynamicEntityColumn)
        {
            foreach (GridEXRow row in _gridInstance.GetRows())
            {
                GridEntity entity;
                if (DynamicGridUtility.GetGridEntity(row, out entity))
                {
                    if (entity.Id == int.Parse(dynamicEntityColumn.EntityId))
                    {
                        return row.Cells[dynamicEntityColumn.Model.ColumnKey];
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Aggiunge una riga alla griglia.
        /// </summary>
        /// <param name="ntt">La riga da aggiungere alla griglia.</param>
        private void AddEntityToGrid(GridEntity ntt)
        {
            GridEXRow gridDynamicEntity = _gridInstance.AddItem();
            gridDynamicEntity.BeginEdit();
            foreach (GridCellEntity entityCell in ntt.Entities)
            {
                gridDynamicEntity.Cells[entityCell.Model.ColumnKey].Value = entityCell.GetValueDescription();
            }
            gridDynamicEntity.Cells["dynamic_entity_id"].Value = ntt.Id;
            gridDynamicEntity.Cells["dynamic_entity"].Value = ntt;
            gridDynamicEntity.EndEdit();
        }

        /// <summary>
        /// Invoca l'evento CommentPanelChanged passando la colonna che ha causato l'invocazione dell'evento.
        /// </summary>
        private void RaiseCommentPanelChanged(EventArgs e, GridEXColumn column)
        {
            if (CommentPanelChanged != null)
            {
                CommentPanelChanged(column, e);
            }
        }

        /// <summary>
        /// Invoca l'evento di CurrentCellChanged per la griglia.
        /// </summary>
        private void RaiseCurrentCellHasChanged()
        {
            if (!_raiseCurrentCellChanged)
            {
                return;
            }
            if (CurrentCellChanged != null)
            {
                CurrentCellChanged(GetCurrentRow(), _gridInstance.CurrentColumn);
            }
        }

        /// <summary>
        /// Invoca l'evento ArrowEnabled.
        /// </summary>
        /// <param name="selectedRows">Le righe selezionate.</param>
        private void RaiseArrowEnabledChanged(List<GridEXRow> selectedRows)
        {
            bool isFirstRow = false;
            bool isLastRow = false;
            selectedRows.ForEach(row =>
            {
                if (row.Position == 0)
                {
                    isFirstRow = true;
                }
                if (row.Position == _gridInstance.RowCount - 1)
                {
                    isLastRow = true;
                }
            });
            if (selectedRows.Count == 0)
            {
                isFirstRow = true;
                isLastRow = true;
            }
            if (ArrowEnabledChanged != null)
            {
                ArrowEnabledChanged(!isFirstRow, !isLastRow);
            }
        }

        /// <summary>
        /// Formatta la cella.
        /// </summary>
        /// <param name="cell">La cella da formattare.</param>
        private void FormatCell(GridEXCell cell, EntityStatus status, bool enabled, bool isSelected)
        {
            cell.FormatStyle = null;
            if (!enabled)
            {
                cell.FormatStyle = disabledFormatStyle;
                return;
            }
            switch (status)
            {
                case EntityStatus.Error:
                    cell.FormatStyle = isSelected ? errorSelectedRowFormat : errorRowFormat;
                    break;
                case EntityStatus.Warning:
                    cell.FormatStyle = isSelected ? warningSelectedRowFormat : warningRowFormat;
                    break;
                default:
                    cell.FormatStyle = isSelected ? normalSelectedRowFormat : normalRowFormat;
                    break;
            }
        }

        /// <summary>
        /// Formatta la riga, ovvero imposta la formattazione di tutte le celle presenti all'interno
        /// della riga passata come parametro.
        /// </summary>
        /// <param name="row">La riga da formattare.</param>
        private void FormatRow(GridEXRow row)
        {
            #region Recupero la GridEntity relativa alla riga
            GridEntity gridEntity = null;
            GridEXCell cell = null;
            cell = row.Cells["dynamic_entity"];
            if (cell == null)
            {
                return;
            }
            if (!(cell.Value is GridEntity))
            {
                return;
            }
            gridEntity = (GridEntity)cell.Value;
            if (gridEntity == null)
            {
                return;
            }
            #endregion

            #region Recupero la selezione

            bool isSelectedRow = IsRowSelected(row);
            #endregion

            foreach (GridCellEntity nttColumn in gridEntity.Entities)
            {
                FormatCell(row.Cells[nttColumn.Model.ColumnKey], nttColumn.ParameterStatus, nttColumn.Enabled, isSelectedRow);
            }
        }

        /// <summary>
        /// Formatta la griglia.
        /// </summary>
        private void FormatGrid()
        {
            foreach (GridEXRow row in _gridInstance.GetRows())
            {
                FormatRow(row);
            }
        }

        private bool IsRowSelected(GridEXRow row)
        {
            bool rval = false;
            #region Recupero la selezione
            List<GridEXRow> selectedRows = DynamicGridUtility.GetRowsFromItemCollection(_gridInstance.SelectedItems);
            selectedRows.ForEach(r => 
            {
                if (r.Position == row.Position)
                {
                    rval = true;
                }
            });
            #endregion
            return rval;
        }

        private void EnableEvents(bool enable)
        {
            _raiseCurrentCellChanged = enable;
            _raiseSelectionChangedEvent = enable;
        }

        private void Log(string message)
        {
            #region Loggo il messaggio
            if (LogRequired != null)
            {
                LogRequired(this, message);
            }
            #endregion
        }

        private void LogException(string sourceDescription, Exception ex)
        {
            #region Loggo il messaggio
            if (LogExceptionRequired != null)
            {
                LogExceptionRequired(this, sourceDescription, ex);
            }
            #endregion
        }
    }
}
