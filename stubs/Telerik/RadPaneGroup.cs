// Stand-in for Telerik.Windows.Controls.RadPaneGroup (Telerik UI for WPF), which no registry serves:
// a TabControl of panes.
using System.Windows.Controls;

namespace Telerik.Windows.Controls
{
    public class RadPaneGroup : TabControl
    {
    }
}
