/*
 * Hosts a WPF element in a Windows Forms control sized to the primary screen's working area and
 * docked to fill.
 */
using System.Windows;
using System.Windows.Forms.Integration;

namespace calravia.GUIMaster
{
    class BTWPFHoster: ElementHost
    {
        internal BTWPFHoster(UIElement wpfComponent)
        {
            InitializeComponent();
            Child = wpfComponent;
        }

        private void InitializeComponent()
        {
            this.SuspendLayout();

            Height = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height;
            Width = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width;
            Dock = System.Windows.Forms.DockStyle.Fill;
            Padding = new System.Windows.Forms.Padding(0, 0, 0, 0);
            Margin = new System.Windows.Forms.Padding(0, 0, 0, 0);

            ResumeLayout(false);
        }
    }
}
