/*
 * Builds a docked user control whose one-column table has two rows. The upper row takes all the
 * remaining height and holds the inner control area, while the lower row sizes to its content and
 * receives nothing here. The mode given to the constructor is stored and exposed read-only.
 */
using System;
using System.Windows.Forms;
using CalraVia.SDC.Manager;

namespace CalraVia.SDC.Gui
{
    /// <summary>
    /// The panel: a layout of two rows, the control area (the step's columns) and the navigation bar
    /// (tabs or wizard buttons)
    /// </summary>
    public class SDCControl : UserControl
    {
        #region Events

        public event EventHandler Closed;
        public event EventHandler Minimized;

        #endregion

        #region Fields

        internal TableLayoutPanel sdcLayoutPanel;
        internal TableLayoutPanel controlArea;
        private readonly SDCMode _mode;

        #endregion

        #region Constructors

        public SDCControl(SDCMode mode)
        {
            _mode = mode;
            InitializeComponent();
        }

        #endregion

        #region Properties

        public SDCMode Mode
        {
            get { return _mode; }
        }

        #endregion

        #region Methods

        private void InitializeComponent()
        {
            sdcLayoutPanel = new TableLayoutPanel();
            controlArea = new TableLayoutPanel();
            SuspendLayout();

            controlArea.Dock = DockStyle.Fill;
            controlArea.Name = "controlArea";
            controlArea.ColumnCount = 1;
            controlArea.RowCount = 1;
            controlArea.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));

            sdcLayoutPanel.Dock = DockStyle.Fill;
            sdcLayoutPanel.Name = "sdcLayoutPanel";
            sdcLayoutPanel.ColumnCount = 1;
            sdcLayoutPanel.RowCount = 2;
            sdcLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            sdcLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            sdcLayoutPanel.RowStyles.Add(new RowStyle(SizeType.AutoSize));
            sdcLayoutPanel.Controls.Add(controlArea, 0, 0);

            Controls.Add(sdcLayoutPanel);
            Name = "SDCControl";
            ResumeLayout(false);
        }

        #endregion
    }
}
