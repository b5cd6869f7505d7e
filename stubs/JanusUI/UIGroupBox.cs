// Stand-in for Janus.Windows.EditControls.UIGroupBox (Janus Systems styled group box), which no registry serves:
// a WinForms GroupBox; the style properties are kept and not drawn.
using System.ComponentModel;
using Janus.Windows.UI;
using Janus.Windows.UI.Dock;

namespace Janus.Windows.EditControls
{
    public class UIGroupBox : System.Windows.Forms.GroupBox, ISupportInitialize
    {
        public Office2007ColorScheme Office2007ColorScheme { get; set; }

        public PanelVisualStyle VisualStyle { get; set; }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
        }
    }
}
