/*
 * Wraps a 24-pixel-high TabControl used as a strip of page names for a dynamic node: each tab's
 * text is a page name, and lookups go by index or by that name. Code that fills, clears or selects
 * tabs sets _silent around the change, so SelectedIndexChanged reaches subscribers only for
 * selections the user makes.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using CalraVia.GalviVex.Localization;
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.Gui.DynamicGrid.Managers
{
    /// <summary>
    /// Tab strip of the pages of a dynamic node (a node whose items are grouped in pages)
    /// </summary>
    internal class TabManager
    {
        internal event TabManagerPageMovedEventHandler PageMoved;
        internal event TabManagerEventHandler SelectedIndexChanged;

        private TabControl _tabs;
        /// <summary>
        /// True only during programmatic changes; adding or clearing tabs can change the
        /// TabControl's selection, and this flag keeps such changes from being reported.
        /// </summary>
        private bool _silent;

        internal TabManager(bool canReorderTabs)
        {
            _tabs = new TabControl();
            _tabs.Height = 24;
            _tabs.SelectedIndexChanged += _tabs_SelectedIndexChanged;
        }

        internal Control TabManagerInstance
        {
            get { return _tabs; }
        }

        internal string SelectedPageName
        {
            get { return _tabs.SelectedTab == null ? null : _tabs.SelectedTab.Text; }
        }

        internal int SelectedPageIndex
        {
            set { SetSelectedPageIndex(value); }
        }

        private void _tabs_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            if (!_silent && SelectedIndexChanged != null)
            {
                SelectedIndexChanged();
            }
        }

        /// <summary>
        /// OrderBy is stable, so pages with equal Order keep their list order. Tabs are appended
        /// after any existing ones, so ResetPageManager must come first when reloading.
        /// </summary>
        internal void AddPages(List<PMTabPage> pages)
        {
            _silent = true;
            foreach (PMTabPage page in pages.OrderBy(p => p.Order))
            {
                _tabs.TabPages.Add(new TabPage(page.Name));
            }
            _silent = false;
        }

        /// <summary>
        /// Starts at tab count plus one and counts up past names already in use. Example: with tabs
        /// "Page 1" and "Page 3" and base text "Page", n starts at 3, which is taken, so the result
        /// is "Page 4".
        /// </summary>
        internal string GetNextPageName()
        {
            string baseName = Localize.GetString("GalviVex.Page");
            int n = _tabs.TabCount + 1;
            while (GetPageIndexFromName(string.Format("{0} {1}", baseName, n)) >= 0)
            {
                n++;
            }
            return string.Format("{0} {1}", baseName, n);
        }

        /// <summary>
        /// Exact, case-sensitive comparison; the first match wins, and -1 means none.
        /// </summary>
        internal int GetPageIndexFromName(string name)
        {
            for (int i = 0; i < _tabs.TabCount; i++)
            {
                if (_tabs.TabPages[i].Text == name)
                {
                    return i;
                }
            }
            return -1;
        }

        internal string GetTabNameFromIndex(int index)
        {
            return index >= 0 && index < _tabs.TabCount ? _tabs.TabPages[index].Text : null;
        }

        internal void ResetPageManager()
        {
            _silent = true;
            _tabs.TabPages.Clear();
            _silent = false;
        }

        /// <summary>
        /// An out-of-range index is ignored; a valid one is selected without raising
        /// SelectedIndexChanged.
        /// </summary>
        internal void SetSelectedPageIndex(int index)
        {
            if (index < 0 || index >= _tabs.TabCount)
            {
                return;
            }
            _silent = true;
            _tabs.SelectedIndex = index;
            _silent = false;
        }

        internal bool GetInvokeRequired()
        {
            return _tabs.InvokeRequired;
        }

        internal void Dispose()
        {
            if (_tabs != null)
            {
                _tabs.SelectedIndexChanged -= _tabs_SelectedIndexChanged;
                _tabs.Dispose();
                _tabs = null;
            }
        }
    }
}
