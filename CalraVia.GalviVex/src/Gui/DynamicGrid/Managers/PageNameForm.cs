/*
 * Modal rename dialog with a text box holding the current page name and OK and Cancel buttons;
 * under ShowDialog each button closes the form with its DialogResult, and Enter and Escape trigger
 * them through AcceptButton and CancelButton.
 */
using System.Windows.Forms;
using CalraVia.GalviVex.Localization;

namespace CalraVia.GalviVex.Gui.DynamicGrid.Managers
{
    /// <summary>
    /// Asks for the new name of a tab page
    /// </summary>
    internal class PageNameForm : Form
    {
        private readonly TextBox _name;

        internal PageNameForm(string currentName)
        {
            Text = Localize.GetString("GalviVex.RenamePage");
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterParent;
            MinimizeBox = false;
            MaximizeBox = false;
            ClientSize = new System.Drawing.Size(280, 70);

            _name = new TextBox();
            _name.Text = currentName;
            _name.SetBounds(10, 10, 260, 20);

            Button ok = new Button();
            ok.Text = "OK";
            ok.DialogResult = DialogResult.OK;
            ok.SetBounds(110, 38, 75, 24);

            Button cancel = new Button();
            cancel.Text = Localize.GetString("GalviVex.Cancel");
            cancel.DialogResult = DialogResult.Cancel;
            cancel.SetBounds(195, 38, 75, 24);

            Controls.Add(_name);
            Controls.Add(ok);
            Controls.Add(cancel);
            AcceptButton = ok;
            CancelButton = cancel;
        }

        /// <summary>
        /// Returns the typed text untrimmed and unchecked, whichever button closed the form, so the
        /// caller must check the dialog result first.
        /// </summary>
        internal string PageName
        {
            get { return _name.Text; }
        }
    }
}
