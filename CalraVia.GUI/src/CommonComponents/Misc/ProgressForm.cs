/*
 * Shows a fixed wait box with a message and a marquee bar while a delegate runs on a
 * BackgroundWorker, then closes itself. The work starts only when the form is shown. When it
 * finishes, the delegate's return value, or the exception it threw, is kept in Result.
 * DialogResult is Abort after an exception and OK otherwise.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using CalraVia.GUI.Template.v2;

namespace CalraVia.GUI.CommonComponents.Misc
{
    /// <summary>
    /// Modal wait dialog: shows a message and a running bar while an operation works in the background,
    /// then closes and keeps its result
    /// </summary>
    public class ProgressForm : Form
    {
        #region Fields

        private readonly BackgroundOperationDelegate _operation;
        private readonly object[] _args;
        private readonly BackgroundWorker _worker = new BackgroundWorker();

        #endregion

        #region Constructors

        public ProgressForm(BTThemeParser themeParser, BackgroundOperationDelegate operation, Form owner, string message, params object[] args)
        {
            _operation = operation;
            _args = args;
            Owner = owner;

            Label label = new Label { Text = message, Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter };
            // Marquee style, because the operation reports no progress to move a real bar.
            ProgressBar bar = new ProgressBar { Style = ProgressBarStyle.Marquee, Dock = DockStyle.Bottom };
            Controls.Add(label);
            Controls.Add(bar);
            ClientSize = new Size(320, 90);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            // With no control box, the caption offers no button to close the dialog before the
            // work is done.
            ControlBox = false;
            ShowInTaskbar = false;
            StartPosition = owner != null ? FormStartPosition.CenterParent : FormStartPosition.CenterScreen;
            Text = owner != null ? owner.Text : String.Empty;

            if (themeParser != null)
            {
                themeParser.ApplyTheme(this);
            }

            // DoWork runs on a pool thread; the worker catches an exception thrown by the delegate
            // and hands it to the completion handler as e.Error.
            _worker.DoWork += (s, e) => e.Result = _operation(_args);
            _worker.RunWorkerCompleted += Worker_RunWorkerCompleted;
            // Starting on Shown keeps the completion handler from closing a form that is not yet
            // on screen.
            Shown += (s, e) => _worker.RunWorkerAsync();
        }

        #endregion

        #region Properties

        /// <summary>
        /// The operation's result, once the dialog has closed
        /// </summary>
        public MyOperationResult Result { get; private set; }

        #endregion

        #region Private Methods

        private void Worker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // e.Error is checked first because reading e.Result after a failure throws. If the
            // delegate returns null or something other than a MyOperationResult, Result becomes an
            // empty one, so Result is not null once the work has completed.
            Result = e.Error != null ? new MyOperationResult { Error = e.Error } : (e.Result as MyOperationResult ?? new MyOperationResult());
            DialogResult = e.Error != null ? DialogResult.Abort : DialogResult.OK;
            Close();
        }

        #endregion
    }
}
