/*
 * A process-wide singleton module that owns the BTValidity WPF view and passes validity data to a
 * PrjValidityManager built over that view. The constructor fills the static state in
 * BTValidatorUtility (master resources, module strings and logger), creates the view, and wires
 * its checkbox events to mgr and its double-click event to VMValidityItemDoubleClick. It then
 * seeds mgr with an empty ProjectValidityGroup. ProjectValidated may be called from any thread,
 * because updates are moved onto the view's dispatcher thread. Dispose unhooks the view events and
 * sets mgr to null, so any later call that goes through mgr fails with a NullReferenceException.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using CalraVia.BTValidityManagerWpf.Utility;
using CalraVia.Core.Logging;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUIMasterCommon;
using CalraVia.GUI.Template.v2;
using CalraVia.Core.Resources;
using CalraVia.Core.Utils;
using System.Windows.Threading;
using System.Threading;

namespace CalraVia.BTValidityManagerWpf
{
    /// <summary>
    /// Invoked with the ValidityItem that was double-clicked in the view.
    /// </summary>
    public delegate void ValidityItemDoubleClickHandler(ValidityItem item);
    public class ValidityManager : GUIMasterModule 
    {
        
        public override event ErrorCollectedEventHandler ErrorCollected;
        public event ValidityItemDoubleClickHandler VMValidityItemDoubleClick;
        public BTValidity BTValidityGUI
        {
            get;
            private set;
        }

        #region SINGLETON
        /// <summary>
        /// Guards the check-and-create in GetInstance, so that concurrent first calls construct
        /// only one instance.
        /// </summary>
        private static readonly object _lockObj = new object ();
        static ValidityManager _instance;

        /// <summary>
        /// Only the first call's arguments are used. Later calls return the existing instance and
        /// ignore every argument, including a different dictionary or language.
        /// </summary>
        public static ValidityManager GetInstance(TxtResourceManager master,
        string language, string logPath, int logLevel, BTThemeParser themeParser, Dictionary<int,string> dictOwnerIdDescriptionKey)
        {
            lock (_lockObj)
            {
                return _instance ?? ( _instance =  new ValidityManager(master,language, logPath,logLevel,themeParser,dictOwnerIdDescriptionKey));
            }
        }

        /// <summary>
        /// Same as the full overload, with a null owner-id dictionary passed on to BTValidity.
        /// </summary>
        public static ValidityManager GetInstance(TxtResourceManager master,
        string language, string logPath, int logLevel, BTThemeParser themeParser)
        {
            return GetInstance(master, language, logPath, logLevel, themeParser, null);
        }
        /// <summary>
        /// The static resources and the logger are set before the view is built.
        /// BTValidatorUtility.Master is assigned here because GetString passes it to the lookup
        /// together with the module strings.
        /// </summary>
        private ValidityManager(TxtResourceManager master,
        string language, string logPath, int logLevel, BTThemeParser themeParser, Dictionary<int, string> dictOwnerIdDescriptionKey)
        {
            _dictOwnerIdDescriptionKey = dictOwnerIdDescriptionKey;
            BTValidatorUtility.Master = master;
            InitLanguageManager(language);
            InitLogger(logPath, logLevel);
            BTValidityGUI = new BTValidity(themeParser,_dictOwnerIdDescriptionKey);
            BTValidityGUI.CheckBoxErrors_CheckedChanged += new EventHandler(BTValidityGUI_CheckBoxErrors_CheckedChanged);
            BTValidityGUI.CheckBoxWarnings_CheckedChanged += new EventHandler(BTValidityGUI_CheckBoxWarnings_CheckedChanged);
            BTValidityGUI.validityItemDoubleClick += new ValidityItemDoubleClickHandler(BTValidityGUI_validityItemDoubleClick);
            mgr = new PrjValidityManager(BTValidityGUI);
            // Gives mgr an empty group before any real validation result arrives.
            mgr.Update(new ProjectValidityGroup());
            
        }

        #endregion SINGLETON

        #region InternalStuff

        void BTValidityGUI_CheckBoxWarnings_CheckedChanged(object sender, EventArgs e)
        {
            mgr.uiCheckBoxWarnings_CheckedChanged(sender, e);
        }

        void BTValidityGUI_CheckBoxErrors_CheckedChanged(object sender, EventArgs e)
        {
            mgr.uiCheckBoxErrors_CheckedChanged(sender, e);
        }

        /// <summary>
        /// Re-raised only when there is a subscriber; otherwise the double-click is dropped.
        /// </summary>
        void BTValidityGUI_validityItemDoubleClick(ValidityItem item)
        {
            if (VMValidityItemDoubleClick != null)
            {
                VMValidityItemDoubleClick(item);
            }
        }

        #endregion InternalStuff

        #region INTERFACE

        /// <summary>
        /// Safe to call from a worker thread, because the update is routed through the dispatcher
        /// check below.
        /// </summary>
        public void ProjectValidated(ProjectValidityGroup prjValidityGroup)
        {
            SafeSetProjectValidity(prjValidityGroup);
        }

        #region ValidityManagerDependency
        PrjValidityManager mgr;
        //plugin could react to language code change and update the gui accordingly

        public override void ChangeLanguage(String langCode, TxtResourceManager newMasterRes)
        {

            // The master is replaced before the module strings are reloaded, and only then are the
            // view texts reset and redrawn, so SetText runs against the new language.
            BTValidatorUtility.Master = newMasterRes;
            InitLanguageManager(langCode);
            BTValidityGUI.SetText();
            BTValidityGUI.Refresh();
        }


        #endregion ValidityManagerDependency



        public void Dispose()
        {
            if (BTValidityGUI != null)
            {
                // Removing a freshly created delegate works because delegate equality compares
                // target and method, so this detaches the handler added in the constructor.
                BTValidityGUI.validityItemDoubleClick -= new ValidityItemDoubleClickHandler(BTValidityGUI_validityItemDoubleClick);
                BTValidityGUI.CheckBoxErrors_CheckedChanged -= new EventHandler(BTValidityGUI_CheckBoxErrors_CheckedChanged);
                BTValidityGUI.CheckBoxWarnings_CheckedChanged -= new EventHandler(BTValidityGUI_CheckBoxWarnings_CheckedChanged);
            }
            
            mgr = null;
        }

        private string _language;
        private string _logPath;
        private int _logLevel;
        private readonly Dictionary<int, string> _dictOwnerIdDescriptionKey;

        public void SetActiveConfiguration(List<int> ownerIds, Guid guid, List<String> projectNameWithErrors)
        {
            mgr.SetActiveConfiguration(ownerIds, guid, projectNameWithErrors);
        }

        /// <summary>
        /// Uses an empty list of projects with errors.
        /// </summary>
        public void SetActiveConfiguration(List<int> ownerIds, Guid guid)
        {
            SetActiveConfiguration(ownerIds, guid, new List<String>());
        }

        /// <summary>
        /// Uses Guid.Empty and an empty list of projects with errors.
        /// </summary>
        public void SetActiveConfiguration(List<int> ownerIds)
        {
            SetActiveConfiguration(ownerIds, Guid.Empty);
        }

        public void SetProjectNameWithErrors(List<string> prjNameWithErrors)
        {
            mgr.SetProjectNameWithErrors(prjNameWithErrors);
        }


        #endregion INTERFACE

        #region PRIVATE
        private void InitLogger(string logPath, int logLevel)
        {
            BTValidatorUtility.InitLogger(logPath,logLevel);

        }
        private void InitLanguageManager(string language)
        {
            // The strings name is built from the language code; for example, "de" gives
            // "BTValidityManagerWpf.strings.de".
            BTValidatorUtility.BTValidityManagerResourceManager = LanguageManager.InitLanguage("BTValidityManagerWpf.Resources",
                            String.Format("BTValidityManagerWpf.strings.{0}", language), language);
            
        }

        private void SetProjectValidity(ProjectValidityGroup prjValidityGroup)
        {
            mgr.Update(prjValidityGroup);
            
        }

        private void ResetProjectValidity()
        {
            mgr.ResetProjectValidity();            
        }

        #region updateUIthreadaware

        private delegate void SafeSetProjectValidityCallBack(ProjectValidityGroup prjValidityGroup);
        /// <summary>
        /// On the view's dispatcher thread the update runs at once. From any other thread,
        /// BeginInvoke queues this same method at Normal priority and returns before the update
        /// happens; when the queued call runs on the UI thread, it takes the direct branch.
        /// </summary>
        private void SafeSetProjectValidity(ProjectValidityGroup prjValidityGroup)
        {
            if (BTValidityGUI.Dispatcher.Thread == Thread.CurrentThread)
            {
                SetProjectValidity(prjValidityGroup);
            }
            else
            {
                SafeSetProjectValidityCallBack c = new SafeSetProjectValidityCallBack(SafeSetProjectValidity);

                BTValidityGUI.Dispatcher.BeginInvoke(c,
                    System.Windows.Threading.DispatcherPriority.Normal, prjValidityGroup);
            }
        } 
        #endregion

        #endregion PRIVATE

    }
}
