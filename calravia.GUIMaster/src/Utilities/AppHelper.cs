/*
 * Holds the application's main form and controller as static state set up by InitManagers.
 * InitManagers builds the main form first, because the status bar manager is made from the form's
 * status bar. The controller is then made from the form, the status bar manager and the passed
 * modules, and the form's text is set last. StartWaitFormWork uses that main form as the owner of
 * a modal progress form, so InitManagers must have run before it is called.
 */
using System.Windows.Forms;
using CalraVia.GUI.CommonComponents.Misc;
using CalraVia.GUI.DeviceSelector;
using CalraVia.GUI.PlantManager;
using CalraVia.GUI.UPNPSearcher;
using CalraVia.GUIMasterCommon;
using CalraVia.SDC;
using CalraVia.BTValidityManagerWpf;

namespace calravia.GUIMaster.Utilities
{
    internal class AppHelper
    {
        internal static MainForm AppMainForm { get; private set; }

        private static calravia.GUIMaster.Managers.StatusBarManager _statusBarManager;
        internal static calravia.GUIMaster.Managers.AppController Controller { get; private set; }

        #region Manager

        internal static void InitManagers(SDCManager sdcModule,
                                          ValidityManager validityManagerModule,
                                          GuiMasterVisualMode visualMode,
                                          string imagePath,
                                          UPNPSearcherManager uPNPSearcherManager,
                                          PlantManagerManager plantManagerManager,
                                          DeviceSelectorManager deviceSelectorManager)
        {
            AppMainForm = new MainForm();
            _statusBarManager = calravia.GUIMaster.Managers.StatusBarManager.GetInstance(AppMainForm.uiStatusBar);
            Controller = calravia.GUIMaster.Managers.AppController.GetInstance(AppMainForm,
                                                           sdcModule,
                                                           validityManagerModule,
                                                           _statusBarManager,
                                                           visualMode,
                                                           imagePath,
                                                           uPNPSearcherManager,
                                                           plantManagerManager,
                                                           deviceSelectorManager);
            // Runs last, after the controller has been created from the form.
            AppMainForm.SetText();
        }
        #endregion Manager


        /// <summary>
        /// Blocks in ShowDialog until the progress form closes, then returns the result that form
        /// recorded. dlg, message and args are passed straight to the progress form.
        /// </summary>
        internal static MyOperationResult StartWaitFormWork(BackgroundOperationDelegate dlg,
                                                            string message, params object[] args)
        {
            ProgressForm pf = new ProgressForm(GenericUtilities.ThemeParser, dlg, AppMainForm, message, args);
            pf.ShowDialog();
            return pf.Result;
        }

    }
}
