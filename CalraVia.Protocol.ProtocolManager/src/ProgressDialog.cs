/*
 * Shows a Windows Forms dialog with a progress bar, a read-only log and an OK button. Every member
 * the worker calls (AddLine, SetProgress, AskIfContinue, Finish) goes through OnUi, so it runs on
 * the dialog's UI thread and the caller waits until it is done. The OK button stays disabled until
 * Finish(false) enables it, so the user can't close the dialog that way while work runs.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace CalraVia.Protocol.ProtocolManager
{
    /// <summary>
    /// The dialog LaunchGUI shows while the operations run: a progress bar and their log. Its
    /// members may be called from the worker thread.
    /// </summary>
    internal class ProgressDialog : Form
    {
        private readonly ProgressBar _progressBar;
        private readonly TextBox _log;
        private readonly Button _close;

        internal ProgressDialog(string title)
        {
            // Underscores in the title show as spaces; a null or empty title gives an empty
            // caption.
            Text = string.IsNullOrEmpty(title) ? "" : title.Replace('_', ' ');
            Size = new Size(520, 320);
            StartPosition = FormStartPosition.CenterParent;
            ShowInTaskbar = false;
            _progressBar = new ProgressBar { Dock = DockStyle.Top };
            _log = new TextBox { Dock = DockStyle.Fill, Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Vertical };
            _close = new Button { Dock = DockStyle.Bottom, Text = "OK", Enabled = false };
            _close.Click += (sender, e) => Close();
            // The Fill log is added first so that it is docked last and gets only the space left
            // between the top bar and the bottom button.
            Controls.Add(_log);
            Controls.Add(_progressBar);
            Controls.Add(_close);
        }

        private void OnUi(Action action)
        {
            // Invoke is synchronous: a worker thread waits here until the action has run, which is
            // what lets AskIfContinue read its answer afterwards.
            if (InvokeRequired)
                Invoke(action);
            else
                action();
        }

        internal void AddLine(string line)
        {
            OnUi(() => _log.AppendText(line + Environment.NewLine));
        }

        internal void SetProgress(int value, int maxValue)
        {
            OnUi(() =>
            {
                // Maximum is kept at least 1 and Value is clamped into 0..Maximum, because
                // ProgressBar rejects an out-of-range Value; for example (7, 5) gives 5 of 5, and
                // (3, 0) gives 1 of 1.
                _progressBar.Maximum = Math.Max(maxValue, 1);
                _progressBar.Value = Math.Max(0, Math.Min(value, _progressBar.Maximum));
            });
        }

        internal bool AskIfContinue(string message)
        {
            bool answer = false;
            // The box is owned by this dialog and uses its title as caption; only OK gives true,
            // while Cancel or closing the box gives false.
            OnUi(() => answer = MessageBox.Show(this, message, Text, MessageBoxButtons.OKCancel, MessageBoxIcon.Question) == DialogResult.OK);
            return answer;
        }

        /// <summary>Closes the dialog, or lets the user close it.</summary>
        internal void Finish(bool close)
        {
            OnUi(() =>
            {
                if (close)
                    Close();
                else
                    _close.Enabled = true;
            });
        }
    }
}
