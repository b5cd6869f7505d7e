// Stand-in for DevComponents.DotNetBar.TabStripTabMovedEventArgs (DevComponents DotNetBar's tab strip
// event data when a tab is dragged to a new place), which no registry serves.
using System;

namespace DevComponents.DotNetBar
{
    public class TabStripTabMovedEventArgs : EventArgs
    {
        public int OldIndex { get; private set; }
        public int NewIndex { get; private set; }
    }
}
