/*
 * Builds a fill-docked view with a one-column table above a help panel docked to the bottom.
 * Callers place controls in table cells with AddControl. They fill or clear the two help labels
 * through SetComments and ResetComments, or hide the panel.
 */
using System.Windows.Forms;

namespace CalraVia.GalviVex.Gui.DynamicGrid
{
    /// <summary>
    /// View of a dynamic node: a layout of grid, tab strip and item toolbar, with a help panel below that
    /// shows the description and comment of the current column
    /// </summary>
    internal class DynamicNodeGrid : UserControl
    {
        private readonly TableLayoutPanel _layout;
        private readonly Label _helpDescription;
        private readonly Label _helpComment;
        private readonly Panel _helpPanel;

        internal DynamicNodeGrid()
        {
            _layout = new TableLayoutPanel();
            _layout.Dock = DockStyle.Fill;
            _layout.ColumnCount = 1;
            _layout.RowCount = 3;
            // Row 0 takes all height left after the two auto-sized rows, so the grid grows with
            // the control while the rows below keep their natural size.
            _layout.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            _layout.RowStyles.Add(new RowStyle(SizeType.AutoSize));
            _layout.RowStyles.Add(new RowStyle(SizeType.AutoSize));

            _helpPanel = new Panel();
            _helpPanel.Dock = DockStyle.Bottom;
            _helpPanel.Height = 48;
            _helpDescription = new Label();
            _helpDescription.Dock = DockStyle.Top;
            _helpDescription.Font = new System.Drawing.Font(Font, System.Drawing.FontStyle.Bold);
            _helpComment = new Label();
            _helpComment.Dock = DockStyle.Fill;
            // The fill label is added before the top-docked one because WinForms docks later-added
            // controls first, so the bold description takes the top strip and the comment fills
            // what remains.
            _helpPanel.Controls.Add(_helpComment);
            _helpPanel.Controls.Add(_helpDescription);

            Controls.Add(_layout);
            // The same rule applies here: the help panel claims its bottom strip before the table
            // fills the rest, and hiding the panel lets the table grow into that space.
            Controls.Add(_helpPanel);
            Dock = DockStyle.Fill;
        }

        internal void AddControl(Control control, int column, int row)
        {
            control.Dock = DockStyle.Fill;
            _layout.Controls.Add(control, column, row);
        }

        internal void HideHelpPanel()
        {
            _helpPanel.Visible = false;
        }

        internal void ResetComments()
        {
            SetComments(string.Empty, string.Empty);
        }

        internal void SetComments(string description, string comment)
        {
            _helpDescription.Text = description;
            _helpComment.Text = comment;
        }
    }
}
