/*
 * Keeps one shared instance that drives the application's status bar: it shows the UI language, a
 * save-state icon with the current file name, a validity icon, and a progress bar that can run as
 * a determinate bar or as a marquee. The first GetInstance call binds the instance to a
 * UIStatusBar, and later calls reuse that binding. Every update reaches a panel through its string
 * key, so each of these keys must exist in the bar: "ProgressBar", "LanguageId", "FileStatus",
 * "FileName" and "ProjectValidity". Only ReportProgress moves itself onto the bar's UI thread.
 */
using System.Drawing;
using System.Threading;
using CalraVia.Core.Exceptions;
using calravia.GUIMaster.Resources;
using calravia.GUIMaster.Utilities;
using CalraVia.GUIMasterCommon;
using Janus.Windows.UI.StatusBar;
using ProgressBar = System.Windows.Forms.ProgressBar;
using ProgressBarStyle = System.Windows.Forms.ProgressBarStyle;

namespace calravia.GUIMaster.Managers
{
    internal class StatusBarManager
    {
        private static StatusBarManager _instance;
        /// <summary>
        /// Guards the check-and-create step in GetInstance so that two threads cannot both build an
        /// instance.
        /// </summary>
        private static readonly object _lockObj = new object();
        private readonly UIStatusBar _statusBar;

        private StatusBarManager(UIStatusBar statusBar)
        {
            _statusBar = statusBar;
            SetLanguageId();
            // The panel stays visible and only the progress bar inside it is hidden, so the
            // panel's space is kept while no operation is running.
            _statusBar.Panels["ProgressBar"].Visible = true;
            (_statusBar.Panels["ProgressBar"].Control as System.Windows.Forms.ProgressBar).Visible = false;
        }

        /// <summary>
        /// The statusBar argument is used only when no instance exists yet. Later calls ignore it,
        /// even when it is null. A null argument on the first call throws BTException.
        /// </summary>
        internal static StatusBarManager GetInstance(UIStatusBar statusBar)
        {
            lock (_lockObj)
            {
                if (_instance == null)
                {
                    if (statusBar == null)
                    {
                        throw new BTException(GenericUtilities.GetString("err.internalError"));
                    }
                    _instance = new StatusBarManager(statusBar);
                }
                return _instance;
            }
        }

        /// <summary>
        /// Clears the shared instance, so the next GetInstance call builds a new one around
        /// whatever bar it is given.
        /// </summary>
        internal static void ReleaseInstance()
        {
            _instance = null;
        }

        internal void SetLanguageId()
        {
            // With no UI culture set, the language panel keeps its previous text.
            if (Thread.CurrentThread.CurrentUICulture == null)
                return;
            _statusBar.Panels["LanguageId"].Text = GenericUtilities.GetLanguageNameFromCode(GenericUtilities.AppLanguage);
        }

        internal void UpdateStatusBar(ProjectStatus projectStatus, string fileName)
        {
            // undefined means "leave the icon as is", and a null fileName keeps the shown name. An
            // empty string, however, does clear the name.
            if (projectStatus != ProjectStatus.undefined)
            {
                SetFileStatus(projectStatus);
            }
            if (fileName != null)
            {
                SetFileName(fileName);
            }
        }

        internal void UpdateValidityIcon(bool isProjectValid)
        {
            _statusBar.Panels["ProjectValidity"].Image = isProjectValid ?  GenericRes.projectValid : GenericRes.projectNotValid;                
        }

        private void SetFileStatus(ProjectStatus status)
        {
            // notSaved is tested as a bit, so any status that carries it shows the notSaved icon,
            // while saved_modified and saved need an exact match. Any other value leaves the
            // current icon in place.
            if ((status & ProjectStatus.notSaved) == ProjectStatus.notSaved)
                _statusBar.Panels["FileStatus"].Image = GenericRes.notSaved;
            else if (status == ProjectStatus.saved_modified)
                _statusBar.Panels["FileStatus"].Image = GenericRes.savedModified;
            else if (status == ProjectStatus.saved)
                _statusBar.Panels["FileStatus"].Image = GenericRes.saved;
        }

        private void SetFileName(string fileName)
        {
            _statusBar.Panels["FileName"].Text = fileName;
        }

        /// <summary>
        /// Resets the range to 0..prgMaxValue. ReportProgress values must fall inside that range,
        /// because ProgressBar.Value throws outside Minimum..Maximum. For example, after
        /// StartProgressWait(100), a report of 150 throws.
        /// </summary>
        internal void StartProgressWait(int prgMaxValue)
        {
            (_statusBar.Panels["ProgressBar"].Control as System.Windows.Forms.ProgressBar).Style = System.Windows.Forms.ProgressBarStyle.Continuous;
            (_statusBar.Panels["ProgressBar"].Control as System.Windows.Forms.ProgressBar).Maximum = prgMaxValue;
            (_statusBar.Panels["ProgressBar"].Control as System.Windows.Forms.ProgressBar).Minimum = 0;
            (_statusBar.Panels["ProgressBar"].Control as System.Windows.Forms.ProgressBar).Value = 0;
            (_statusBar.Panels["ProgressBar"].Control as System.Windows.Forms.ProgressBar).Visible = true;
        }

        internal void StopProgressWait()
        {
            (_statusBar.Panels["ProgressBar"].Control as System.Windows.Forms.ProgressBar).Value = 0;
            (_statusBar.Panels["ProgressBar"].Control as System.Windows.Forms.ProgressBar).Visible = false;
        }

        /// <summary>
        /// The delegate lets ReportProgress call itself again through Control.Invoke.
        /// </summary>
        private delegate void ReportProgressCallBack(int prgMaxValue);

        internal void ReportProgress(int prgMaxValue)
        {
            // Invoke blocks the calling worker until the UI thread has run the nested call, which
            // then takes the else branch. Despite its name, the argument becomes the current
            // Value.
            if (_statusBar.InvokeRequired)
            {
                var d = new ReportProgressCallBack(ReportProgress);
                _statusBar.Invoke(d, new object[] { prgMaxValue });
            }
            else
            {
                (_statusBar.Panels["ProgressBar"].Control as System.Windows.Forms.ProgressBar).Value = prgMaxValue;
            }
        }

        internal void StartRotatingBar()
        {
            (_statusBar.Panels["ProgressBar"].Control as System.Windows.Forms.ProgressBar).Style = System.Windows.Forms.ProgressBarStyle.Marquee;
            (_statusBar.Panels["ProgressBar"].Control as System.Windows.Forms.ProgressBar).Visible = true;
        }

        /// <summary>
        /// Puts the style back to Continuous before hiding the bar, so the marquee animation does
        /// not carry over.
        /// </summary>
        internal void StopRotatingBar()
        {
            (_statusBar.Panels["ProgressBar"].Control as System.Windows.Forms.ProgressBar).Style = System.Windows.Forms.ProgressBarStyle.Continuous;
            (_statusBar.Panels["ProgressBar"].Control as System.Windows.Forms.ProgressBar).Visible = false;
        }
    }
}
