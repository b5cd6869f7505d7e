/*
 * A tab strip with one tab per page name, in the order AddPage is called. Selecting a tab, by the
 * user or through SelectedPageIndex, raises SelectedIndexChanged with the new index. DoDispose
 * unhooks the inner TabControl, and after it no more events are raised.
 */
using System.Windows.Forms;
using CalraVia.GUI.CommonComponents.Grids.Misc;

namespace CalraVia.SDC.Gui.Navigation
{
    internal delegate void PageManagerEventHandler(object sender, PageManagerEventArgs e);

    /// <summary>
    /// Navigation by tabs: one tab per step
    /// </summary>
    internal class TabManager : UserControl
    {
        #region Events

        internal event PageManagerEventHandler SelectedIndexChanged;

        #endregion

        #region Fields

        private TabControl _tabs;

        #endregion

        #region Constructors

        internal TabManager()
        {
            _tabs = new TabControl();
            _tabs.Dock = DockStyle.Fill;
            _tabs.SelectedIndexChanged += _tabs_SelectedIndexChanged;
            Controls.Add(_tabs);
            Height = 24;
            Dock = DockStyle.Fill;
        }

        #endregion

        #region Properties

        internal int SelectedPageIndex
        {
            get { return _tabs.SelectedIndex; }
            set
            {
                // An index out of 0..TabCount-1 is ignored and the selection stays as it was; for
                // example -1, or 3 with three tabs.
                if (value >= 0 && value < _tabs.TabCount)
                {
                    _tabs.SelectedIndex = value;
                }
            }
        }

        #endregion

        #region Methods

        internal void AddPage(string name)
        {
            _tabs.TabPages.Add(new TabPage(name));
        }

        private void _tabs_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            // An index of -1, which TabControl reports when no tab is selected, is not passed on.
            if (SelectedIndexChanged != null && _tabs.SelectedIndex >= 0)
            {
                SelectedIndexChanged(this, new PageManagerEventArgs(_tabs.SelectedIndex));
            }
        }

        internal void DoDispose()
        {
            if (_tabs != null)
            {
                _tabs.SelectedIndexChanged -= _tabs_SelectedIndexChanged;
                // Once _tabs is null, a second call does nothing.
                _tabs = null;
            }
        }

        #endregion
    }
}
