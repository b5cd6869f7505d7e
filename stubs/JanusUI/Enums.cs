// Stand-in for the enumerations of Janus.Windows.UI (Janus Systems UI controls), which no registry serves:
// only the values this program uses.
namespace Janus.Windows.UI
{
    public enum InheritableBoolean
    {
        Default,
        True,
        False
    }

    public enum Office2007ColorScheme
    {
        Default,
        Blue,
        Silver,
        Black
    }

    public enum VisualStyle
    {
        Standard,
        Office2003,
        Office2007
    }
}

namespace Janus.Windows.UI.Dock
{
    public enum PanelVisualStyle
    {
        Standard,
        Office2003,
        Office2007
    }
}
