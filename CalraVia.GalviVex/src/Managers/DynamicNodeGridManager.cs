/*
 * Hosts an editable grid of dynamic-node entities, a tab strip for pages and an item toolbar, and
 * turns user actions on them into changes to the current DynamicNode. The constructor builds the
 * three sub-managers, places their controls in one DynamicNodeGrid container and subscribes to
 * their events. Draw then binds a node, which every handler reads through GetNode, so Draw must
 * run before the user interacts with the grid. Each handler edits the node and then calls
 * RaiseEvents, which notifies owners in a fixed order: save first, then validation and
 * project-modified, then entity count. Formal cell checks and logging are handed outward through
 * events, and Dispose unsubscribes before releasing the controls.
 */
namespace CalraVia.GalviVex.Managers
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text;
    using System.Windows.Forms;

    using CalraVia.GUI.Plugins.Common;

    using CalraVia.Core;
    using CalraVia.Core.Exceptions;
    using CalraVia.Core.Validation.ProjectsValidity;

    using CalraVia.GalviVex;
    using CalraVia.GalviVex.Gui;
    using CalraVia.GalviVex.Model;
    using CalraVia.GalviVex.Gui.DynamicGrid;
    using CalraVia.GalviVex.Gui.DynamicGrid.GridEx;
    using CalraVia.GalviVex.Utility;
    using CalraVia.GalviVex.Gui.DynamicGrid.Managers;
    using CalraVia.GalviVex.Localization;

    internal class DynamicNodeGridManager : IGalviVexControl
    {
        #region events

        /// <summary>
        /// Raised by RaiseSaveDynamicNode with the current node; it fires before validation
        /// whenever RaiseEvents is asked to save.
        /// </summary>
        internal event SaveDynamicNode SaveDynamicNode;
        /// <summary>
        /// Receives the node id, the current entity count and an isModified flag after adds and
        /// removals.
        /// </summary>
        internal event DynamicNodeCountChangedEventHandlerInternal DynamicNodeCountChanged;

        internal event ValidationRequired_Internal ValidationRequired;
        internal event EventHandler ProjectModified;

        internal event PropertyAddedCallback PropertyAdded;
        internal event PropertyModifiedCallback PropertyModified;

        /// <summary>
        /// Needs a subscriber before cells are edited: CellUpdating throws when no handler is
        /// attached, while UpdateDynamicEntityColumnValue just skips the check.
        /// </summary>
        internal event FormalCheckRequiredEventHandler FormalCheckRequired;

        /// <summary>
        /// The two log events are the only outlet for messages and exceptions; with no subscriber
        /// they are dropped.
        /// </summary>
        internal event LogRequiredEventHandler LogRequired;
        internal event LogExceptionRequiredEventHandler LogExceptionRequired;

        #endregion

        #region instance variables

        private ItemManagerManager _theItemManagerInstance;
        private TabManager _theTabManagerInstance;
        private PMGridManager _theGridManagerInstance;

        /// <summary>
        /// Images container handed to the grid manager at construction and not used otherwise here.
        /// </summary>
        private PGImagesContainer _imgCont;

        private DynamicNodeGrid _grid;

        #endregion

        #region properties

        /// <summary>
        /// Node bound by Draw; it stays null until the first Draw, and every handler except
        /// GridSizeChanged and ResetSelectedTabPage dereferences it without a check.
        /// </summary>
        private DynamicNode GetNode { get; set; }

        #endregion

        /// <summary>
        /// showHelp false hides the help panel and clears its comments; canReorderTabs is passed to
        /// the tab manager.
        /// </summary>
        internal DynamicNodeGridManager(PGImagesContainer imgCont, bool showHelp, bool canReorderTabs)
        {
            _imgCont = imgCont;

            _theItemManagerInstance = new ItemManagerManager();
            _theGridManagerInstance = new PMGridManager(_imgCont);
            _theTabManagerInstance = new TabManager(canReorderTabs);

            _grid = new DynamicNodeGrid();
            if (!showHelp)
            {
                _grid.HideHelpPanel();
                _grid.ResetComments();
            }
            // Places the grid, the tab strip and the item toolbar in the container at positions
            // (0,0), (0,1) and (0,2).
            _grid.AddControl(_theGridManagerInstance.Grid, 0, 0);
            _grid.AddControl(_theTabManagerInstance.TabManagerInstance, 0, 1);
            _grid.AddControl(_theItemManagerInstance.ItemManagerControl, 0, 2);

            // Subscribes last, so no sub-manager event can reach a handler before all three
            // managers exist.
            AssignEventHandler();
        }

        #region dispose

        /// <summary>
        /// Can be called twice: the second call finds every field null and does nothing.
        /// </summary>
        internal void Dispose()
        {
            if (_grid != null)
            {
                // Must run before the managers are disposed and nulled, because it dereferences
                // each of them.
                UnssignEventHandler();

                _grid.Dispose();
                _grid = null;
            }

            if (_theGridManagerInstance != null)
            {
                _theGridManagerInstance.Dispose();
                _theGridManagerInstance = null;
            }
            if (_theItemManagerInstance != null)
            {
                _theItemManagerInstance.Dispose();
                _theItemManagerInstance = null;
            }
            if (_theTabManagerInstance != null)
            {
                _theTabManagerInstance.Dispose();
                _theTabManagerInstance = null;
            }
        }

        #endregion

        #region events to be managed

        /// <summary>
        /// Every handler registered here runs against GetNode, so events that fire before Draw bind
        /// a node will fail inside the handlers.
        /// </summary>
        private void AssignEventHandler()
        {
            _theGridManagerInstance.ArrowEnabledChanged += new ArrowEnabledChangedEventHandler(_theGridManagerInstance_ArrowEnabledChanged);
            _theGridManagerInstance.PropertyButtonClick += new CellActionEventHandler(_theGridManagerInstance_PropertyButtonClick);
            _theGridManagerInstance.CellUpdated += new CellUpdatedEventHandler(_theGridManagerInstance_CellUpdated);
            _theGridManagerInstance.CellDoubleClicked += new EventHandler(_theGridManagerInstance_CellDoubleClicked);
            _theGridManagerInstance.CommentPanelChanged += new EventHandler(_theGridManagerInstance_CommentPanelChanged);
            _theGridManagerInstance.GridSizeChanged += new EventHandler(_theGridManagerInstance_GridSizeChanged);
            _theGridManagerInstance.ColumnResized += new EventHandler(_theGridManagerInstance_ColumnResized);
            _theGridManagerInstance.CellUpdating += new UpdatingTheCellEventHandler(_theGridManagerInstance_CellUpdating);
            _theGridManagerInstance.SelectedRowsChanged += new SelectedRowsChangedEventHandler(_theGridManagerInstance_SelectedRowsChanged);
            _theGridManagerInstance.CurrentCellChanged += new CellActionEventHandler(_theGridManagerInstance_CurrentCellChanged);
            _theGridManagerInstance.LogExceptionRequired += new LogExceptionRequiredEventHandler(_theGridManagerInstance_LogExceptionRequired);
            _theGridManagerInstance.LogRequired += new LogRequiredEventHandler(_theGridManagerInstance_LogRequired);

            _theItemManagerInstance.AddItem_Click += new EventHandler(_theItemManagerInstance_AddItem_Click);
            _theItemManagerInstance.AddPage_Click += new EventHandler(_theItemManagerInstance_AddPage_Click);
            _theItemManagerInstance.MoveDown_Click += new EventHandler(_theItemManagerInstance_MoveDown_Click);
            _theItemManagerInstance.MoveUp_Click += new EventHandler(_theItemManagerInstance_MoveUp_Click);
            _theItemManagerInstance.Remove_Click += new EventHandler(_theItemManagerInstance_Remove_Click);
            _theItemManagerInstance.RemoveAll_Click += new EventHandler(_theItemManagerInstance_RemoveAll_Click);
            _theItemManagerInstance.RemovePage_Click += new EventHandler(_theItemManagerInstance_RemovePage_Click);
            _theItemManagerInstance.RenamePage_Click += new EventHandler(_theItemManagerInstance_RenamePage_Click);

            _theTabManagerInstance.PageMoved += new TabManagerPageMovedEventHandler(_theTabManagerInstance_PageMoved);
            _theTabManagerInstance.SelectedIndexChanged += new TabManagerEventHandler(_theTabManagerInstance_SelectedIndexChanged);
        }

        /// <summary>
        /// Forwards grid-manager log messages through this class's own LogRequired event with this
        /// instance as sender.
        /// </summary>
        void _theGridManagerInstance_LogRequired(object sender, string message)
        {
            this.Log(message);
        }

        void _theGridManagerInstance_LogExceptionRequired(object sender, string sourceDescription, Exception ex)
        {
            this.LogException(sourceDescription, ex);
        }

        /// <summary>
        /// Keeps the node's focused cell in step with the grid's current cell; a null column or a
        /// row with no entity leaves focus unchanged.
        /// </summary>
        void _theGridManagerInstance_CurrentCellChanged(Janus.Windows.GridEX.GridEXRow row, Janus.Windows.GridEX.GridEXColumn column)
        {
            try
            {
                if (column == null)
                {
                    return;
                }

                GridEntity ntt = null;
                if (DynamicGridUtility.GetGridEntity(row, out ntt))
                {
                    // The column key picks the matching cell entity inside the row's entity.
                    GridCellEntity cellEntity = ntt.GetEntityByColumnKey(column.Key);
                    this.GetNode.SetFocusedEntity(cellEntity);
                }
            }
            catch (Exception ex)
            {
                // Failures are logged rather than propagated, so a bad row never breaks grid
                // navigation.
                this.LogException("[DynamicNodeGridManager][_theGridManagerInstance_CurrentCellChanged]", ex);
            }
        }

        /// <summary>
        /// Stores the entities behind the selected rows in the node status, which must be a
        /// GridStatusInformation for the assignment to succeed.
        /// </summary>
        void _theGridManagerInstance_SelectedRowsChanged(List<Janus.Windows.GridEX.GridEXRow> selectedRows)
        {
            List<GridEntity> selectedEntities = DynamicGridUtility.GetEntitiesFromRows(selectedRows);
            (GetNode.Status as GridStatusInformation).SelectedItems = selectedEntities;
        }

        /// <summary>
        /// Runs the formal check before the grid accepts a new value; the return value tells
        /// whether the value is accepted, and errorDescription carries the reason text.
        /// </summary>
        bool _theGridManagerInstance_CellUpdating(GridCellEntity nttColumn, object value, out string errorDescription)
        {
            if (FormalCheckRequired != null)
            {
                // A cleared cell is checked as an empty string rather than null.
                if (value == null) { value = string.Empty; }

                ValidityItem errDesrctiption;
                // Passes false for the last argument here, while the post-update check in
                // UpdateDynamicEntityColumnValue passes true.
                bool ret = FormalCheckRequired(nttColumn, value, out errDesrctiption, false);
                // No ValidityItem yields a null description.
                errorDescription = errDesrctiption == null ? null : errDesrctiption.ItemValidityDescription;
                return ret;
            }
            else
            {
                throw new Exception("");
            }
        }

        /// <summary>
        /// Removes the handlers with new delegate instances; removal matches on target and method,
        /// so these detach the ones added in AssignEventHandler.
        /// </summary>
        private void UnssignEventHandler()
        {
            _theGridManagerInstance.ArrowEnabledChanged -= new ArrowEnabledChangedEventHandler(_theGridManagerInstance_ArrowEnabledChanged);
            _theGridManagerInstance.PropertyButtonClick -= new CellActionEventHandler(_theGridManagerInstance_PropertyButtonClick);
            _theGridManagerInstance.CellUpdated -= new CellUpdatedEventHandler(_theGridManagerInstance_CellUpdated);
            _theGridManagerInstance.CellDoubleClicked -= new EventHandler(_theGridManagerInstance_CellDoubleClicked);
            _theGridManagerInstance.CommentPanelChanged -= new EventHandler(_theGridManagerInstance_CommentPanelChanged);
            _theGridManagerInstance.GridSizeChanged -= new EventHandler(_theGridManagerInstance_GridSizeChanged);
            _theGridManagerInstance.ColumnResized -= new EventHandler(_theGridManagerInstance_ColumnResized);
            _theGridManagerInstance.SelectedRowsChanged -= new SelectedRowsChangedEventHandler(_theGridManagerInstance_SelectedRowsChanged);
            _theGridManagerInstance.CurrentCellChanged -= new CellActionEventHandler(_theGridManagerInstance_CurrentCellChanged);
            _theGridManagerInstance.LogExceptionRequired -= new LogExceptionRequiredEventHandler(_theGridManagerInstance_LogExceptionRequired);
            _theGridManagerInstance.LogRequired -= new LogRequiredEventHandler(_theGridManagerInstance_LogRequired);

            _theItemManagerInstance.AddItem_Click -= new EventHandler(_theItemManagerInstance_AddItem_Click);
            _theItemManagerInstance.AddPage_Click -= new EventHandler(_theItemManagerInstance_AddPage_Click);
            _theItemManagerInstance.MoveDown_Click -= new EventHandler(_theItemManagerInstance_MoveDown_Click);
            _theItemManagerInstance.MoveUp_Click -= new EventHandler(_theItemManagerInstance_MoveUp_Click);
            _theItemManagerInstance.Remove_Click -= new EventHandler(_theItemManagerInstance_Remove_Click);
            _theItemManagerInstance.RemoveAll_Click -= new EventHandler(_theItemManagerInstance_RemoveAll_Click);
            _theItemManagerInstance.RemovePage_Click -= new EventHandler(_theItemManagerInstance_RemovePage_Click);
            _theItemManagerInstance.RenamePage_Click -= new EventHandler(_theItemManagerInstance_RenamePage_Click);

            _theTabManagerInstance.PageMoved -= new TabManagerPageMovedEventHandler(_theTabManagerInstance_PageMoved);
            _theTabManagerInstance.SelectedIndexChanged -= new TabManagerEventHandler(_theTabManagerInstance_SelectedIndexChanged);
        }

        /// <summary>
        /// Shows the description and comment of the column model behind the sender column in the
        /// help panel; a sender that is not a GridEXColumn is ignored.
        /// </summary>
        void _theGridManagerInstance_CommentPanelChanged(object sender, EventArgs e)
        {
            if (!(sender is Janus.Windows.GridEX.GridEXColumn)) { return; }

            Janus.Windows.GridEX.GridEXColumn column = sender as Janus.Windows.GridEX.GridEXColumn;

            string descrition = null;
            string comment = null;

            if (column == null)
            {
                descrition = this.GetNode.EntityModel.GetDescription();
                comment = this.GetNode.EntityModel.GetComment();
            }
            else
            {
                // Looks the model up by column key, so the grid column keys must match the keys in
                // EntityModel.
                GridCellEntityModel columnModel = this.GetNode.EntityModel.GetColumnModel(column.Key);
                descrition = columnModel.GetDescription();
                comment = columnModel.GetComment();
            }

            this._grid.SetComments(descrition, comment);
        }

        /// <summary>
        /// Records the newly selected page by name on the node, then redraws the grid from the
        /// node.
        /// </summary>
        private void _theTabManagerInstance_SelectedIndexChanged()
        {
            GetNode.SetSelectedPage(_theTabManagerInstance.SelectedPageName);
            _theGridManagerInstance.Draw(GetNode);
        }

        /// <summary>
        /// Swaps the Order values of the pages at the old and new tab indexes and lets the node
        /// re-sort its pages; for example orders 3 and 1 become 1 and 3.
        /// </summary>
        private void _theTabManagerInstance_PageMoved(DevComponents.DotNetBar.TabStripTabMovedEventArgs e)
        {
            PMTabPage newPage = GetNode.GetTabPage(_theTabManagerInstance.GetTabNameFromIndex(e.NewIndex));
            PMTabPage oldPage = GetNode.GetTabPage(_theTabManagerInstance.GetTabNameFromIndex(e.OldIndex));

            int tmpOrder = newPage.Order;
            newPage.Order = oldPage.Order;
            oldPage.Order = tmpOrder;

            GetNode.ReorderTabs();

            // The move changes which pages and rows are current, so button states are recomputed.
            SetButtonsEnabled();
        }

        /// <summary>
        /// Does nothing if no page is selected or the dialog is cancelled; otherwise the new name
        /// goes straight onto the page.
        /// </summary>
        private void _theItemManagerInstance_RenamePage_Click(object sender, EventArgs e)
        {
            PMTabPage page = GetNode.GetTabPage(_theTabManagerInstance.SelectedPageName);
            if (page == null) { return; }

            PageNameForm fm = new PageNameForm(_theTabManagerInstance.SelectedPageName);
            fm.ShowDialog();

            if (fm.DialogResult == DialogResult.Cancel) { return; }

            page.Name = fm.PageName;

            // Raises validation and save but not the count event, since renaming adds or removes
            // no entities.
            RaiseEvents(true, true, false, false);
        }

        private void _theItemManagerInstance_RemovePage_Click(object sender, EventArgs e)
        {
            string pageName = _theTabManagerInstance.SelectedPageName;
            PMTabPage tabPage = GetNode.GetTabPage(pageName);
            // Removing a page needs a selected page; without one this throws instead of returning.
            if (tabPage == null) { throw new BTException(); }

            GetNode.RemoveTabPage(pageName);
            // Uses the id from tabPage, read before removal, to drop the page's entities, so no
            // entity is left pointing at a missing page.
            GetNode.RemoveAllEntitiesOfTab(tabPage.Id);
            // Picks a new selected page when the removed one was selected, so Draw and the tab
            // handlers still find one.
            GetNode.SetSelectedTabPageIfNecessary();
            RaiseEvents(true, true, true, true);

            // Forces the tab strip to repaint after the page list changed.
            _theTabManagerInstance.TabManagerInstance.Invalidate();
        }

        /// <summary>
        /// After confirmation, clears the entities of the selected tab when tabs are managed,
        /// otherwise every entity of the node.
        /// </summary>
        private void _theItemManagerInstance_RemoveAll_Click(object sender, EventArgs e)
        {
            try
            {

                string caption = GalviVexUtility.ApplicationName;
                string message = Localize.GetString("GalviVex.ConfirmDeleteAllItems");

                if (!AskConfirmToUser(message, caption)) { return; }

                if (GetNode.Editing.ManageTabs)
                {
                    int pageId = GetNode.GetTabIdFromName(_theTabManagerInstance.SelectedPageName);
                    GetNode.RemoveAllEntitiesOfTab(pageId);
                }
                else
                {
                    GetNode.RemoveAllEntities();
                }
                // Selection and focus are reset because the entities they referred to no longer
                // exist.
                GetNode.ResetSelectedEntities();
                GetNode.ResetFocusedEntity();
                this.SetButtonsEnabled();
                this.RaiseEvents(true, true, true, true);
            }
            catch (Exception ex)
            {
                this.LogException("[DynamicNodeGridManager][_theItemManagerInstance_RemoveAll_Click]", ex);
            }
        }

        /// <summary>
        /// Shows a Yes/No warning box; any answer other than Yes, including closing the box, counts
        /// as refusal.
        /// </summary>
        private static bool AskConfirmToUser(string message, string caption)
        {
            DialogResult userAnswer = MessageBox.Show(
                message,
                caption,
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Warning);

            return userAnswer == DialogResult.Yes;
        }

        /// <summary>
        /// After confirmation, removes the entities of the selected rows, then selects the entity
        /// the node chose as next and refocuses the same column in it.
        /// </summary>
        private void _theItemManagerInstance_Remove_Click(object sender, EventArgs e)
        {
            try
            {

                string caption = GalviVexUtility.ApplicationName;
                string message = Localize.GetString("GalviVex.ConfirmDeleteItems");

                if (!AskConfirmToUser(message, caption)) { return; }

                List<int> toRemoveIndexes = new List<int>();

                int entityid;
                foreach (Janus.Windows.GridEX.GridEXRow row in this._theGridManagerInstance.GetSelectedRows())
                {
                    // Rows that carry no entity id are skipped, so they never reach
                    // RemoveEntities.
                    if (!DynamicGridUtility.GetGridEntityId(row, out entityid)) { continue; }
                    toRemoveIndexes.Add(entityid);
                }

                var focusedEntity = GetNode.GetFocusedEntity();
                bool focused = focusedEntity != null;
                // The focused column key is captured now because the focused entity may be among
                // those being removed.
                string focusedCellColumnKey = focused ? focusedEntity.Model.ColumnKey : null;

                // per sapere quale va selezionato dopo aver eliminato gli elementi
                // prima perchè dopo sarà già stato fatto uno shift della lista
                int nextEntToSelect = GetNode.GetNextSelectedEntityOnRemove(toRemoveIndexes);

                GetNode.RemoveEntities(toRemoveIndexes);
                GetNode.ResetSelectedEntities();
                GetNode.ResetFocusedEntity();

                // Only a positive id is reselected; zero or below leaves nothing selected after
                // the removal.
                if (nextEntToSelect > 0)
                {
                    var ntt = GetNode.GetEntity(nextEntToSelect);
                    if (ntt != null)
                    {
                        GetNode.AddSelectedEntity(ntt);
                        if (focused)
                        {
                            GetNode.SetFocusedEntity(ntt.GetEntityByColumnKey(focusedCellColumnKey));
                        }
                    }
                }

                this.RaiseEvents(true, true, true, true);
            }
            catch (Exception ex)
            {
                this.LogException("[DynamicNodeGridManager][_theItemManagerInstance_Remove_Click]", ex);
            }
        }

        /// <summary>
        /// Double-clicking an enabled cell advances its value through IncrementValue and reports
        /// the change; disabled cells are left alone.
        /// </summary>
        private void _theGridManagerInstance_CellDoubleClicked(object sender, EventArgs e)
        {
            try
            {
                GridCellEntity cell = sender as GridCellEntity;
                if (!cell.Enabled) { return; }

                cell.IncrementValue();
                ManagePropertyModification(cell);

                // Refreshes the grid so the incremented value is shown.
                _theGridManagerInstance.Refresh();
            }
            catch (Exception ex)
            {
                LogException("[DynamicNodeGridManager][_theGridManagerInstance_CellDoubleClicked]", ex);
            }
        }

        private void _theItemManagerInstance_MoveUp_Click(object sender, EventArgs e)
        {
            MoveRows(RowMoveDirection.Up);
        }

        private void _theItemManagerInstance_MoveDown_Click(object sender, EventArgs e)
        {
            MoveRows(RowMoveDirection.Down);
        }

        /// <summary>
        /// Creates a page named by the tab manager, makes it the only selected page and adds it to
        /// the node.
        /// </summary>
        private void _theItemManagerInstance_AddPage_Click(object sender, EventArgs e)
        {
            try
            {

                string newPageName = _theTabManagerInstance.GetNextPageName();

                // The post-increment gives the page the current NextTabId and advances the node's
                // counter, so the next page gets a fresh id.
                PMTabPage page = new PMTabPage(this.GetNode.NextTabId++, newPageName, GetNode.GetNextTabOrder());

                this.GetNode.ResetSelectedPage();
                page.Selected = true;

                this.GetNode.AddTabPage(page);

                // No count event here, since a new page has no entities yet.
                this.RaiseEvents(true, true, false, false);
            }
            catch (Exception ex)
            {
                this.LogException("[DynamicNodeGridManager][_theItemManagerInstance_AddPage_Click]", ex);
            }
        }

        /// <summary>
        /// Adds an entity to the selected tab's page when tabs are managed, otherwise to the node
        /// as a whole, and makes it the only selected entity.
        /// </summary>
        private void _theItemManagerInstance_AddItem_Click(object sender, EventArgs e)
        {
            try
            {
                GridEntity ngNtt = null;
                PMTabPage page = null;
                if (this.GetNode.Editing.ManageTabs)
                {

                    page = GetNode.GetTabPage(_theTabManagerInstance.SelectedPageName);
                    // With tabs managed a selected page is required; a null page makes this throw,
                    // and the exception is logged below.
                    ngNtt = GetNode.AddNewEntity(page.Id);
                }
                else
                {
                    ngNtt = GetNode.AddNewEntity();
                }

                this.GetNode.ResetSelectedEntities();

                // If a cell was focused, focus moves to the same column in the new entity.
                GridCellEntity focused = this.GetNode.GetFocusedEntity();
                if (focused != null)
                {
                    GridCellEntity newCell = ngNtt.GetEntityByColumnKey(focused.Model.ColumnKey);
                    GetNode.SetFocusedEntity(newCell);
                }

                this.GetNode.AddSelectedEntity(ngNtt);

                if (this.PropertyAdded != null)
                {
                    // PropertyAdded fires before RaiseEvents, so its subscribers see the entity
                    // before save and validation run.
                    this.PropertyAdded(ngNtt);
                }

                this.RaiseEvents(true, true, true, true);
            }
            catch (Exception ex)
            {
                this.LogException("[DynamicNodeGridManager][_theItemManagerInstance_AddItem_Click]", ex);
            }
        }

        /// <summary>
        /// Commits an edited cell through UpdateDynamicEntityColumnValue, using the column key to
        /// find the cell.
        /// </summary>
        private void _theGridManagerInstance_CellUpdated(Janus.Windows.GridEX.ColumnActionEventArgs e, GridEntity ntt, string value)
        {
            try
            {
                this.UpdateDynamicEntityColumnValue(ntt, e.Column.Key, value);
            }
            catch (Exception ex)
            {
                this.LogException("[DynamicNodeGridManager][_theGridManagerInstance_CellUpdated]", ex);
            }
        }

        /// <summary>
        /// Stores the grid's current widths on every column model after a user resize.
        /// </summary>
        private void _theGridManagerInstance_ColumnResized(object sender, EventArgs e)
        {
            SaveColumnWidth();
        }

        private void SaveColumnWidth()
        {
            GetNode.EntityModel.ColumnList.ForEach(columnModel =>
            {
                // Each column model's width is read back from the grid by its key.
                columnModel.ColumnWidth = _theGridManagerInstance.GetColumnWidth(columnModel.ColumnKey);
            });
        }

        /// <summary>
        /// Set only while validation is raised, so grid resizes caused by validation do not reset
        /// the column widths.
        /// </summary>
        private bool ignoreResize = false;
        /// <summary>
        /// On a grid resize, marks the widths as not initialised and has the grid manager
        /// recalculate them for the current model.
        /// </summary>
        private void _theGridManagerInstance_GridSizeChanged(object sender, EventArgs e)
        {
            if (ignoreResize) { return; }

            // The grid can resize before the first Draw binds a node.
            if (GetNode == null) { return; }
            GetNode.EntityModel.AreColumnWidthInited = false;

            _theGridManagerInstance.CalculateColumnWidth(this.GetNode.EntityModel);
        }

        /// <summary>
        /// Opens the plugin editor for the clicked cell; only an OK response writes the plugin's
        /// value to the cell, its description to the grid text and the value to the node.
        /// </summary>
        private void _theGridManagerInstance_PropertyButtonClick(Janus.Windows.GridEX.GridEXRow currentRow, Janus.Windows.GridEX.GridEXColumn currentColumn)
        {
            GridEntity ntt;
            if (!DynamicGridUtility.GetGridEntity(currentRow, out ntt)) { return; }
            GridCellEntity ent = ntt.GetEntityByColumnKey(currentColumn.Key);

            PluginManagerBase pluginLogic = ent.Plugin;
            pluginLogic.Show();

            if (pluginLogic.GetResponse() == CalraVia.GUI.Plugins.Common.Response.OK)
            {

                ent.Value = PluginManager.GetPluginValue(ent);
                currentRow.Cells[ent.Model.ColumnKey].Text = pluginLogic.GetDescription();
                // The node is updated by entity id and column key, and the cell it returns is the
                // one reported as modified.
                var ret = GetNode.UpdateGridCellEntityValue(ntt.Id, ent.Value, ent.Model.ColumnKey);

                ManagePropertyModification(ret);
            }
        }

        /// <summary>
        /// Applies the grid's arrow states to the move buttons, then recomputes the other toolbar
        /// buttons.
        /// </summary>
        private void _theGridManagerInstance_ArrowEnabledChanged(Boolean enableUp, Boolean enableDown)
        {
            _theItemManagerInstance.SetMoveUpButtonEnabling(enableUp);
            _theItemManagerInstance.SetMoveDownButtonEnabling(enableDown);

            this.SetButtonsEnabled();
        }

        /// <summary>
        /// Notifies PropertyModified subscribers with the changed cell, then raises validation and
        /// save without a count change.
        /// </summary>
        private void ManagePropertyModification(GridCellEntity col)
        {
            if (PropertyModified != null)
            {
                PropertyModified(col);
            }

            this.RaiseEvents(true, true, false, false);
        }

        #endregion

        #region public Gui Methods

        internal void SetVisibility(bool visible)
        {
            this._grid.Visible = visible;
        }

        internal void ChangeLanguage()
        {
            _theItemManagerInstance.ChangeLanguage();
        }

        /// <summary>
        /// Uses the page Order as the tab index, so it relies on tab positions matching page
        /// orders.
        /// </summary>
        internal void SetTabPageSelected(PMTabPage tpage)
        {
            this._theTabManagerInstance.SelectedPageIndex = tpage.Order;
        }

        internal void ResetSelectedTabPage()
        {
            if (this.GetNode != null)
            {
                this.GetNode.ResetSelectedPage();
            }
        }

        /// <summary>
        /// Binds the node and rebuilds every control from it; the toolbar and tabs come first, then
        /// grid rows, then column widths, comments, buttons and enabled state.
        /// </summary>
        internal void Draw(DynamicNode node)
        {
            this.GetNode = node;

            _theItemManagerInstance.SetEditingParameters(GetNode.Editing);
            _theItemManagerInstance.ReInitItemManager();

            _theTabManagerInstance.ResetPageManager();
            // The tab strip is shown only when the item manager reports that tab pages are
            // managed.
            _theTabManagerInstance.TabManagerInstance.Visible = _theItemManagerInstance.AreTabPagesManaged;
            if (GetNode.TabPages.Count > 0)
            {
                _theTabManagerInstance.AddPages(GetNode.TabPages);
                PMTabPage selectedPageCandidate = GetNode.GetSelectedPage();
                if (selectedPageCandidate == null)
                {
                    // With no page marked selected, the first page becomes selected so the tab
                    // strip has a current page.
                    selectedPageCandidate = GetNode.SetFirstTabPageSelected();
                }

                if (selectedPageCandidate != null)
                {
                    _theTabManagerInstance.SetSelectedPageIndex(_theTabManagerInstance.GetPageIndexFromName(GetNode.GetSelectedPage().Name));
                }
            }

            _theGridManagerInstance.Draw(GetNode);

            // Widths are calculated from the model before being applied to the node's columns, so
            // the grid must already be drawn.
            _theGridManagerInstance.CalculateColumnWidth(this.GetNode.EntityModel);
            _theGridManagerInstance.SetColumnsWidth(this.GetNode);

            _grid.SetComments(this.GetNode.EntityModel.GetDescription(), this.GetNode.EntityModel.GetComment());

            SetButtonsEnabled();

            // Applies the node's Enabled flag last, after the buttons were set from the selection.
            _theGridManagerInstance.SetEnabled(node.Enabled);
            _theItemManagerInstance.SetEnabled(node.Enabled);
        }

        #endregion

        #region IGalviVexControl

        /// <summary>
        /// True when any of the four controls needs its calls marshalled to the thread that created
        /// it.
        /// </summary>
        public bool GetInvokeRequired()
        {
            return _grid.InvokeRequired
                || _theGridManagerInstance.GetInvokeRequired()
                || _theItemManagerInstance.GetInvokeRequired()
                || _theTabManagerInstance.GetInvokeRequired();
        }

        public Control GetControl()
        {
            return _grid;
        }

        #endregion

        #region helper methods

        /// <summary>
        /// Passes the node and whether at least one row is selected to the item manager, which sets
        /// the button states; failures are logged.
        /// </summary>
        private void SetButtonsEnabled()
        {
            try
            {
                List<Janus.Windows.GridEX.GridEXRow> selectedRows = _theGridManagerInstance.GetSelectedRows();
                // Despite the name, this is true for any non-empty selection, not just exactly one
                // row.
                bool isOneRowSelected = (selectedRows != null) && (selectedRows.Count > 0);

                this._theItemManagerInstance.SetButtonsEnabled(this.GetNode, isOneRowSelected);
            }
            catch (Exception ex)
            {
                LogException("[DynamicNodeGridManager][SetButtonsEnabled]", ex);
            }
        }

        /// <summary>
        /// The parameters select which notifications fire, but they always fire in the order save,
        /// validation plus project-modified, count; the last flag is forwarded as isModified.
        /// </summary>
        private void RaiseEvents(
            bool raiseValidationRequired,
            bool raiseSaveDynamicNode,
            bool raiseReportCountChanged,
            bool reportCountChanged_isMOdified)
        {
            if (raiseSaveDynamicNode)
            {
                RaiseSaveDynamicNode();
            }

            if (raiseValidationRequired)
            {
                RaiseLaunchValidation();
                RaiseProjectModified();
            }

            if (raiseReportCountChanged)
            {
                ReportCountChanged(reportCountChanged_isMOdified);
            }
        }

        /// <summary>
        /// Raised with a null EventArgs.
        /// </summary>
        private void RaiseProjectModified()
        {
            if (this.ProjectModified != null)
            {
                this.ProjectModified(this, null);
            }
        }

        /// <summary>
        /// Suppresses GridSizeChanged while validation subscribers run, then re-enables it.
        /// </summary>
        private void RaiseLaunchValidation()
        {
            ignoreResize = true;

            if (this.ValidationRequired != null) { this.ValidationRequired(); }

            ignoreResize = false;
        }

        private void RaiseSaveDynamicNode()
        {
            if (SaveDynamicNode != null)
            {
                SaveDynamicNode(GetNode);
            }
        }

        /// <summary>
        /// Reads the node id and entity count at the moment of raising, so it reflects any add or
        /// remove already done.
        /// </summary>
        private void ReportCountChanged(bool isModified)
        {
            if (this.DynamicNodeCountChanged != null)
            {
                this.DynamicNodeCountChanged(GetNode.NodeId, GetNode.GetNumberOfEntities(), isModified);
            }
        }

        /// <summary>
        /// Collects the entity ids of the selected rows, asks the node to shift them one step,
        /// redraws and raises validation and save.
        /// </summary>
        private void MoveRows(RowMoveDirection direction)
        {
            IOrderedEnumerable<Janus.Windows.GridEX.GridEXRow> selectedRows = null;

            // Mette i record in ordine ascendente o discendente per la posizione
            try
            {
                selectedRows = this._theGridManagerInstance.GetSelectedRows()
                                    .OrderBy(r => r.Position);

                if (direction == RowMoveDirection.Down)
                {
                    // Re-sorts descending for a downward move; for rows at positions 4, 2 and 7,
                    // Up yields 2, 4, 7 and Down yields 7, 4, 2.
                    selectedRows = selectedRows.OrderByDescending(r => r.Position);
                }

                List<int> movingRows = new List<int>();
                selectedRows
                    .ToList()
                    .ForEach(row =>
                    {
                        GridEntity ent;
                        // The return only skips this row inside the lambda; rows without an entity
                        // are left out of the move.
                        if (!DynamicGridUtility.GetGridEntity(row, out ent)) { return; }

                        movingRows.Add(ent.Id);
                    });

                // The ids are passed in the order built above, with true meaning a downward move.
                this.GetNode.SwitchEntitiesOrder(movingRows, direction == RowMoveDirection.Down);
                _theGridManagerInstance.Draw(GetNode);

                this.RaiseEvents(true, true, false, false);
            }
            catch (Exception ex)
            {
                this.LogException("[DynamicNodeGridManager][MoveRows]", ex);
            }
        }

        /// <summary>
        /// Returns the row before or after the given row depending on the direction, or null for
        /// any other value.
        /// </summary>
        private Janus.Windows.GridEX.GridEXRow GetNearRow(Janus.Windows.GridEX.GridEXRow row, RowMoveDirection direction)
        {
            switch (direction)
            {
                case RowMoveDirection.Up:
                    return this._theGridManagerInstance.GetPreviousRow(row);

                case RowMoveDirection.Down:
                    return this._theGridManagerInstance.GetNextRow(row);

                default:
                    return null;
            }
        }

        /// <summary>
        /// Stores the value on the node first, then runs the formal check on the updated cell and
        /// attaches the result as its FormalValidity.
        /// </summary>
        private void UpdateDynamicEntityColumnValue(GridEntity ntt, string columnKey, string value)
        {
            GridCellEntity ngCell = GetNode.UpdateGridCellEntityValue(ntt, value, columnKey);

            if (FormalCheckRequired != null)
            {
                ValidityItem ValDescription;
                FormalCheckRequired(ngCell, value, out ValDescription, true);

                // The validity item is stored whatever it holds, so a null result replaces any
                // earlier one on the cell.
                ngCell.FormalValidity = ValDescription;
            }

            ManagePropertyModification(ngCell);

            // Refreshes after notification so the grid shows both the new value and its validity
            // state.
            this._theGridManagerInstance.Refresh();
        }

        private void Log(string message)
        {
            if (this.LogRequired != null)
            {
                this.LogRequired(this, message);
            }
        }

        /// <summary>
        /// Forwards exceptions to LogExceptionRequired subscribers with the given source tag; with
        /// no subscriber the exception is silently dropped.
        /// </summary>
        private void LogException(string sourceDescription, Exception ex)
        {
            if (this.LogExceptionRequired != null)
            {
                this.LogExceptionRequired(this, sourceDescription, ex);
            }
        }

        #endregion
    }
}
