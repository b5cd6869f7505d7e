using System.Windows.Forms;

namespace CalraVia.GalviVex.Gui
{
    /// <summary>
    /// Root view of the parameter editor: holds the property grid (static nodes) and the grid view (dynamic nodes),
    /// one of which is visible at a time
    /// </summary>
    public class GalviVex : UserControl
    {
        public GalviVex()
        {
            Name = "GalviVex";
            Dock = DockStyle.Fill;
        }

        internal void AddControl(Control control)
        {
            control.Dock = DockStyle.Fill;
            Controls.Add(control);
        }

        internal bool GetInvokeRequired()
        {
            return InvokeRequired;
        }
    }
}
