using System;

namespace CalraVia.GUI.CommonComponents.Grids.Misc
{
    /// <summary>
    /// Page selection of a page manager (tab strip)
    /// </summary>
    public class PageManagerEventArgs : EventArgs
    {
        public PageManagerEventArgs(int selectedId)
        {
            SelectedId = selectedId;
        }

        /// <summary>
        /// Index of the page asked for
        /// </summary>
        public int SelectedId { get; private set; }
    }
}
