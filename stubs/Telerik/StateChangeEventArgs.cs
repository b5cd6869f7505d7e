// Stand-in for Telerik.Windows.Controls.Docking.StateChangeEventArgs (Telerik UI for WPF: the panes whose
// state changed), which no registry serves.
using System.Collections.Generic;
using System.Windows;

namespace Telerik.Windows.Controls.Docking
{
    public class StateChangeEventArgs : RoutedEventArgs
    {
        public StateChangeEventArgs(IEnumerable<RadPane> panes)
        {
            Panes = panes;
        }

        public IEnumerable<RadPane> Panes { get; private set; }
    }
}
