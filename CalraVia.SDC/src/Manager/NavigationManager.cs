/*
 * Drives step navigation for either a wizard or a tab control, chosen once in the constructor, so
 * only one of _wizard and _tab is ever created. Every requested move, whether from the wizard's
 * Home, Back or Next buttons, from GoToStep or from a tab click, first goes through IndexChanging.
 * IndexChanging raises PageChanging and lets subscribers refuse the move unless AllowNavigate is
 * set. Accepted wizard moves update _actualStep and the button states through SetActualStep.
 * Accepted tab moves update _selectedPageIndex, and refused ones put the old tab back. Clicks on
 * the wizard's inner button bar are passed straight on to this class's own events.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows.Forms;
using CalraVia.Core.Exceptions;
using CalraVia.GUI.CommonComponents.Grids.Misc;
using CalraVia.SDC.Localization;
using CalraVia.SDC.Model;
using CalraVia.SDC.Utility;
using CalraVia.SDC.Gui.Navigation;

// ReSharper disable once CheckNamespace
namespace CalraVia.SDC.Manager {
    internal class NavigationManager {
        // Eventi
        internal event PageChangingEventHandler PageChanging;
        internal event EventHandler BTNInnerBackClick;
        internal event EventHandler BTNInnerNextClick;
        internal event EventHandler BTNInnerMoveUpClick;
        internal event EventHandler BTNInnerMoveDownClick;
        internal event EventHandler BTNInnerCutClick;
        internal event EventHandler BTNInnerPasteClick;
        internal event EventHandler BTNInnerCopyClick;

        //property
        internal bool AllowNavigate { get; set; }

        // Costanti
        private const int _firstStep = 0;

        // variabili private
        private readonly SDCStyle _style;
        /// <summary>
        /// Count of wizard steps, set only in the Wizard branch; it stays 0 in tab mode, where
        /// UpdateNavigationButtons does nothing.
        /// </summary>
        private readonly int _stepNumber;
        /// <summary>
        /// Last tab index that IndexChanging accepted; a refused tab click is reverted to this
        /// value.
        /// </summary>
        private int _selectedPageIndex;
        /// <summary>
        /// Zero-based current wizard step, -1 until SetActualStep runs, which the Wizard branch of
        /// the constructor does at once.
        /// </summary>
        private int _actualStep = -1;
        /// <summary>
        /// Set while a refused tab change is being reverted, so that a SelectedIndexChanged raised
        /// by the revert is ignored instead of asking PageChanging again.
        /// </summary>
        private bool _silent;

        private WizardManager _wizard;
        private TabManager _tab;

        // Costruttori: le stringhe sono nei resource
        internal NavigationManager(SDCStyle style, List<Step> stepList) {
            if (style != SDCStyle.Wizard && style != SDCStyle.Tab) {
                throw new BTException(Localize.GetString("err.internalError"));
            }

            _style = style;

            switch (_style) {
                case SDCStyle.Tab:

                    _tab = new TabManager();

                    // Tab mode has no minimum step count; each step becomes one page, titled by
                    // looking up the step's Name as a localization key.
                    for (int index = 0; index < stepList.Count; index++) {
                        Step s = SDCUtility.GetStepFromIndex(index, stepList);
                        _tab.AddPage(Localize.GetString(s.Name));
                    }
                    _tab.SelectedPageIndex = _selectedPageIndex;
                    break;

                case SDCStyle.Wizard:
                    _wizard = new WizardManager();

                    _stepNumber = stepList.Count;
                    // A wizard needs at least two steps; with one, Back and Next would both stay
                    // disabled.
                    if (_stepNumber < 2) {
                        throw new BTException(string.Format(Localize.GetString("err.NumeberOfStepsNotCorrect"),_stepNumber));
                    }

                    // With 3 steps this passes 1 and 3 to the step label, disables Home and Back,
                    // and enables Next.
                    SetActualStep(_firstStep);
                    break;
            }

            AssignEventHandlers();
        }

        private void AssignEventHandlers() {
            // Metto tutti i gestori del wizard
            if (_wizard != null) {
                _wizard.BTNBackClick += _wizard_BTNBackClick;
                _wizard.BTNHomeClick += _wizard_BTNHomeClick;
                _wizard.BTNNextClick += _wizard_BTNNextClick;
                _wizard.BTNInnerBackClick += _wizard_BTNInnerBackClick;
                _wizard.BTNInnerCutClick += _wizard_BTNInnerCutClick;
                _wizard.BTNInnerMoveDownClick += _wizard_BTNInnerMoveDownClick;
                _wizard.BTNInnerMoveUpClick += _wizard_BTNInnerMoveUpClick;
                _wizard.BTNInnerNextClick += _wizard_BTNInnerNextClick;
                _wizard.BTNInnerPasteClick += _wizard_BTNInnerPasteClick;
                _wizard.BTNInnerCopyClick += _wizard_BTNInnerCopyClick;
            }

            if (_tab != null) {
                // Metto il gestore del cambio della pagina della tabList
                _tab.SelectedIndexChanged += _tab_SelectedIndexChanged;
            }
        }

        void _tab_SelectedIndexChanged(object sender, PageManagerEventArgs e) {
            if (_silent) {
                return;
            }

            // e.SelectedId is the requested page and is what PageChanging receives; on refusal the
            // tab is set back to the last accepted index while _silent is true.
            if (!IndexChanging(e.SelectedId)) {
                _silent = true;
                _tab.SelectedPageIndex = _selectedPageIndex;
                _silent = false;
                return;
            }

            // Read from the tab rather than from e.SelectedId, so the stored index matches what
            // the tab now shows.
            _selectedPageIndex = _tab.SelectedPageIndex;
        }

        public void SetActualStep(int actStep) {
            _actualStep = actStep;
            UpdateNavigationButtons();
        }

        /// <summary>
        /// Button states come only from _actualStep and _stepNumber: Home and Back need a step
        /// above 0, and Next needs one below the last. With 4 steps at step 3, the label gets 4 of
        /// 4 and only Next is disabled.
        /// </summary>
        public void UpdateNavigationButtons() {
            if (_wizard != null) {
                _wizard.SetStepLabel(_actualStep + 1, _stepNumber);
                _wizard.SetBtnHomeEnabled(_actualStep > 0);
                _wizard.SetBtnBackEnabled(_actualStep > 0);
                _wizard.SetBtnNextEnabled(_actualStep < _stepNumber - 1);
            }
        }

        // gestori Wizard
        private void _wizard_BTNNextClick(object sender, EventArgs e) {
            // The target is computed before PageChanging is asked, so subscribers see the step
            // being moved to, not the current one.
            int next = _actualStep + 1;
            if (!IndexChanging(next)) {
                return;
            }
            SetActualStep(next);
        }

        private void _wizard_BTNHomeClick(object sender, EventArgs e) {
            const int next = _firstStep;
            if (!IndexChanging(next)) {
                return;
            }
            SetActualStep(next);
        }

        private void _wizard_BTNBackClick(object sender, EventArgs e) {
            int next = _actualStep - 1;
            if (!IndexChanging(next)) {
                return;
            }
            SetActualStep(next);
        }

        /// <summary>
        /// Each inner-bar handler forwards the wizard's click with its original sender and args;
        /// with no subscriber the click is dropped.
        /// </summary>
        private void _wizard_BTNInnerPasteClick(object sender, EventArgs e) {
            if (BTNInnerPasteClick != null) {
                BTNInnerPasteClick(sender, e);
            }
        }

        private void _wizard_BTNInnerNextClick(object sender, EventArgs e) {
            if (BTNInnerNextClick != null) {
                BTNInnerNextClick(sender, e);
            }
        }

        private void _wizard_BTNInnerMoveUpClick(object sender, EventArgs e) {
            if (BTNInnerMoveUpClick != null) {
                BTNInnerMoveUpClick(sender, e);
            }
        }

        private void _wizard_BTNInnerMoveDownClick(object sender, EventArgs e) {
            if (BTNInnerMoveDownClick != null) {
                BTNInnerMoveDownClick(sender, e);
            }
        }

        private void _wizard_BTNInnerCopyClick(object sender, EventArgs e) {
            if (BTNInnerCopyClick != null) {
                BTNInnerCopyClick(sender, e);
            }
        }
        
        private void _wizard_BTNInnerCutClick(object sender, EventArgs e) {
            if (BTNInnerCutClick != null) {
                BTNInnerCutClick(sender, e);
            }
        }

        private void _wizard_BTNInnerBackClick(object sender, EventArgs e) {
            if (BTNInnerBackClick != null) {
                BTNInnerBackClick(sender, e);
            }
        }

        /// <summary>
        /// Detaches exactly the handlers that AssignEventHandlers attached, with the same wizard
        /// and tab checks.
        /// </summary>
        private void UnassignEventHandlers() {
            // Tolgo tutti i gestori del wizard
            if (_wizard != null) {
                _wizard.BTNBackClick -= _wizard_BTNBackClick;
                _wizard.BTNHomeClick -= _wizard_BTNHomeClick;
                _wizard.BTNNextClick -= _wizard_BTNNextClick;
                _wizard.BTNInnerBackClick -= _wizard_BTNInnerBackClick;
                _wizard.BTNInnerCutClick -= _wizard_BTNInnerCutClick;
                _wizard.BTNInnerMoveDownClick -= _wizard_BTNInnerMoveDownClick;
                _wizard.BTNInnerMoveUpClick -= _wizard_BTNInnerMoveUpClick;
                _wizard.BTNInnerNextClick -= _wizard_BTNInnerNextClick;
                _wizard.BTNInnerPasteClick -= _wizard_BTNInnerPasteClick;
                _wizard.BTNInnerCopyClick -= _wizard_BTNInnerCopyClick;
            }

            if (_tab != null) {
                // Tolgo il gestore del cambio della pagina della tabList
                _tab.SelectedIndexChanged -= _tab_SelectedIndexChanged;
            }
        }

        /// <summary>
        /// Wizard mode goes through the same PageChanging check as the buttons. Tab mode only sets
        /// the page index, so any check happens in _tab_SelectedIndexChanged if the tab raises
        /// SelectedIndexChanged for it.
        /// </summary>
        internal void GoToStep(int stepIndex) {
            if (_wizard != null) {
                int next = stepIndex;

                if (IndexChanging(next)) {
                    SetActualStep(next);
                }
            }
                
            if (_tab != null) {
                _tab.SelectedPageIndex = stepIndex;
            }
        }

        internal void SetBTGUIButtonsVisibility(bool visible) {
            if (_wizard == null) {
                return;
            }

            _wizard.SetInnerButtonBarVisiblity(visible);
        }

        /// <summary>
        /// Each value is passed on unchanged, null included, and the wizard's setters decide what
        /// null means; in tab mode the call does nothing.
        /// </summary>
        internal void SetBTGUIButtonsEnabled(bool? backEnabled, bool? aheadEnabled, bool? upEnabled, bool? downEnabled, bool? copyEnabled, bool? cutEnabled, bool? pasteEnabled) {
            if (_wizard == null) {
                return;
            }

            _wizard.SetInnerBackButtonEnabled(backEnabled);
            _wizard.SetInnerNextButtonEnabled(aheadEnabled);
            _wizard.SetInnerUpButtonEnabled(upEnabled);
            _wizard.SetInnerDownButtonEnabled(downEnabled);
            _wizard.SetInnerPasteButtonEnabled(pasteEnabled);
            _wizard.SetInnerCutButtonEnabled(cutEnabled);
            _wizard.SetInnerCopyButtonEnabled(copyEnabled);
        }

        /// <summary>
        /// Returns the control the chosen style created; after Dispose it returns null because both
        /// fields are cleared.
        /// </summary>
        internal UserControl NavigationControl {
            get {
                switch (_style) {
                    case SDCStyle.Tab:
                        return _tab;

                    case SDCStyle.Wizard:
                        return _wizard;

                    default:
                        return null;
                }
            }
        }

        /// <summary>
        /// The fields are cleared after disposal, so a second call does nothing.
        /// </summary>
        internal void Dispose() {
            if (_wizard != null) {
                _wizard.DoDispose();
                _wizard = null;
            }

            if (_tab != null) {
                _tab.DoDispose();
                _tab.Dispose();
                _tab = null;
            }
        }

        /// <summary>
        /// Returns true when nobody listens; otherwise PageChanging is raised with the target
        /// index. With several subscribers only the last one's result counts, as with any multicast
        /// delegate that returns a value. AllowNavigate overrides a refusal: a handler that returns
        /// false while AllowNavigate is true still lets the move happen.
        /// </summary>
        protected bool IndexChanging(int nextPage) {
            if (PageChanging == null) {
                return true;
            }
            bool changeDone = PageChanging(nextPage);
            return changeDone || AllowNavigate;
        }
    }
}
