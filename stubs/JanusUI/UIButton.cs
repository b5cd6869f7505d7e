// Stand-in for Janus.Windows.EditControls.UIButton (Janus Systems styled button), which no registry serves:
// a WinForms Button; the style properties are kept and not drawn.
using Janus.Windows.UI;

namespace Janus.Windows.EditControls
{
    public class UIButton : System.Windows.Forms.Button
    {
        public Office2007ColorScheme Office2007ColorScheme { get; set; }

        public bool ShowFocusRectangle { get; set; }

        public VisualStyle VisualStyle { get; set; }
    }
}
