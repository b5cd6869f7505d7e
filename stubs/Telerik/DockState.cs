// Stand-in for Telerik.Windows.Controls.Docking.DockState (Telerik UI for WPF), which no registry serves.
namespace Telerik.Windows.Controls.Docking
{
    public enum DockState
    {
        DockedLeft,
        DockedRight,
        DockedTop,
        DockedBottom
    }
}
