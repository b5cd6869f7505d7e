/*
 * Builds a FlowLayoutPanel of eight auto-sized buttons and re-raises each button's click as one of
 * its own events, so the host grid handles item and page commands without touching the buttons.
 * The Editing parameters decide which buttons show (ReInitItemManager) and limit which are enabled
 * (SetButtonsEnabled), so SetEditingParameters should come before both. Move up and move down are
 * never hidden here, and the caller sets their enabling. ChangeLanguage runs once in the
 * constructor and can be called again to relabel the buttons.
 */
using System;
using System.Windows.Forms;
using CalraVia.GalviVex.Localization;
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.Gui.DynamicGrid.Managers
{
    /// <summary>
    /// Toolbar of a dynamic node: add, remove, remove all, move up/down items; add, remove, rename tab pages.
    /// The buttons follow the node's editing parameters.
    /// </summary>
    internal class ItemManagerManager
    {
        /// <summary>
        /// Each event is raised with this manager as sender, not the button, and passes on the
        /// button's own EventArgs.
        /// </summary>
        internal event EventHandler AddItem_Click;
        internal event EventHandler AddPage_Click;
        internal event EventHandler MoveUp_Click;
        internal event EventHandler MoveDown_Click;
        internal event EventHandler Remove_Click;
        internal event EventHandler RemoveAll_Click;
        internal event EventHandler RemovePage_Click;
        internal event EventHandler RenamePage_Click;

        /// <summary>
        /// Not readonly because Dispose sets it to null. It parents every button, so the order
        /// buttons are added in is their display order.
        /// </summary>
        private FlowLayoutPanel _bar;
        private readonly Button _btnAddItem;
        private readonly Button _btnRemove;
        private readonly Button _btnRemoveAll;
        private readonly Button _btnMoveUp;
        private readonly Button _btnMoveDown;
        private readonly Button _btnAddPage;
        private readonly Button _btnRemovePage;
        private readonly Button _btnRenamePage;
        /// <summary>
        /// Starts as a default Editing so the members that read it work before SetEditingParameters
        /// is called.
        /// </summary>
        private Editing _editing;

        internal ItemManagerManager()
        {
            _bar = new FlowLayoutPanel();
            _bar.AutoSize = true;
            _bar.Dock = DockStyle.Fill;
            _btnAddItem = AddButton("btnAddItem", (s, e) => Raise(AddItem_Click, e));
            _btnRemove = AddButton("btnRemove", (s, e) => Raise(Remove_Click, e));
            _btnRemoveAll = AddButton("btnRemoveAll", (s, e) => Raise(RemoveAll_Click, e));
            _btnMoveUp = AddButton("btnMoveUp", (s, e) => Raise(MoveUp_Click, e));
            _btnMoveDown = AddButton("btnMoveDown", (s, e) => Raise(MoveDown_Click, e));
            _btnAddPage = AddButton("btnAddPage", (s, e) => Raise(AddPage_Click, e));
            _btnRemovePage = AddButton("btnRemovePage", (s, e) => Raise(RemovePage_Click, e));
            _btnRenamePage = AddButton("btnRenamePage", (s, e) => Raise(RenamePage_Click, e));
            _editing = new Editing();
            ChangeLanguage();
        }

        internal Control ItemManagerControl
        {
            get { return _bar; }
        }

        internal bool AreTabPagesManaged
        {
            get { return _editing.ManageTabs; }
        }

        private Button AddButton(string name, EventHandler click)
        {
            Button button = new Button();
            button.Name = name;
            button.AutoSize = true;
            button.Click += click;
            _bar.Controls.Add(button);
            return button;
        }

        /// <summary>
        /// A null handler means nobody subscribed, and the click is dropped.
        /// </summary>
        private void Raise(EventHandler handler, EventArgs e)
        {
            if (handler != null)
            {
                handler(this, e);
            }
        }

        internal void ChangeLanguage()
        {
            _btnAddItem.Text = Localize.GetString("GalviVex.AddItem");
            _btnRemove.Text = Localize.GetString("GalviVex.RemoveItem");
            _btnRemoveAll.Text = Localize.GetString("GalviVex.RemoveAllItems");
            _btnMoveUp.Text = Localize.GetString("GalviVex.MoveUp");
            _btnMoveDown.Text = Localize.GetString("GalviVex.MoveDown");
            _btnAddPage.Text = Localize.GetString("GalviVex.AddPage");
            _btnRemovePage.Text = Localize.GetString("GalviVex.RemovePage");
            _btnRenamePage.Text = Localize.GetString("GalviVex.RenamePage");
        }

        /// <summary>
        /// A null argument falls back to default parameters. The buttons change only on the next
        /// ReInitItemManager or SetButtonsEnabled call.
        /// </summary>
        internal void SetEditingParameters(Editing editing)
        {
            _editing = editing ?? new Editing();
        }

        /// <summary>
        /// Shows the buttons the editing parameters allow
        /// </summary>
        internal void ReInitItemManager()
        {
            // Sets visibility only; SetButtonsEnabled sets the enabled state of the same buttons,
            // and a hidden button stays hidden whatever its Enabled value.
            bool addRemove = _editing.AddOrRemoveItem;
            _btnAddItem.Visible = addRemove;
            _btnRemove.Visible = addRemove;
            _btnRemoveAll.Visible = addRemove;
            _btnAddPage.Visible = _editing.ManageTabs;
            _btnRemovePage.Visible = _editing.ManageTabs;
            _btnRenamePage.Visible = _editing.ManageTabs && _editing.TabPages.AllowRename;
        }

        /// <summary>
        /// Call after any change to the node's entity count, page count or row selection. Example:
        /// with MaxItems 5 and five entities, add is disabled; with MinPages 1 and one tab page,
        /// remove page is disabled. This method does not touch rename page or the move buttons.
        /// </summary>
        internal void SetButtonsEnabled(DynamicNode node, bool isOneRowSelected)
        {
            int count = node.GetNumberOfEntities();
            _btnAddItem.Enabled = count < _editing.MaxItems;
            _btnRemove.Enabled = isOneRowSelected;
            _btnRemoveAll.Enabled = count > 0;
            _btnAddPage.Enabled = _editing.ManageTabs && node.TabPages.Count < _editing.MaxPages;
            _btnRemovePage.Enabled = _editing.ManageTabs && node.TabPages.Count > _editing.MinPages;
        }

        /// <summary>
        /// In WinForms a disabled panel makes its buttons act disabled but keeps each button's own
        /// Enabled flag, so their states return when the bar is enabled again.
        /// </summary>
        internal void SetEnabled(bool enabled)
        {
            _bar.Enabled = enabled;
        }

        internal void SetMoveUpButtonEnabling(bool enabled)
        {
            _btnMoveUp.Enabled = enabled;
        }

        internal void SetMoveDownButtonEnabling(bool enabled)
        {
            _btnMoveDown.Enabled = enabled;
        }

        internal bool GetInvokeRequired()
        {
            return _bar.InvokeRequired;
        }

        /// <summary>
        /// Disposing the panel also disposes its buttons; the null check makes a second call do
        /// nothing.
        /// </summary>
        internal void Dispose()
        {
            if (_bar != null)
            {
                _bar.Dispose();
                _bar = null;
            }
        }
    }
}
