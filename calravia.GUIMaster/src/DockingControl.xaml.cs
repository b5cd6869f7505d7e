/*
 * Hosts a main content pane and three side panels (validator, searcher on the right, selector on
 * the left) inside a Telerik RadDocking. The main pane takes a WPF UserControl or a Windows Forms
 * control wrapped in a WindowsFormsHost. Searcher and selector containers are built on their first
 * Add call, and after that they are only attached to or detached from the docking items. Their pin
 * state is saved on removal and restored on the next Add. Every Add, Show, Remove and docking pin
 * or unpin raises OnPanePinChanged with the pane kind, and removal always reports false.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.DragDrop;
using Telerik.Windows.Controls.Docking;
using calravia.GUIMaster.Utilities;
using System.Windows.Forms.Integration;

namespace calravia.GUIMaster
{
    /// <summary>
    /// Gestione Pannelli con Telerik DockControl
    /// </summary>
    public partial class WpfDockingControl : UserControl
    {
        /// <summary>
        /// GetSelectedPane uses these names to map a RadPane back to a GUIMasterPanes value. The
        /// searcher and selector panes get these names when they are built, so a pane with any
        /// other name maps to Unknown.
        /// </summary>
        const string _paneNameSearcher = "radPaneSearcher";
        const string _paneNameValidator = "radPaneValidator";
        const string _paneNameSelector = "radPaneSelector";

        /// <summary>
        /// The flag is true when a pane is shown or pinned and false when it is removed or
        /// unpinned. For searcher and selector, Add passes the restored pin state, so it can also
        /// be false.
        /// </summary>
        public event OnPanePinChangedHandler OnPanePinChanged;

        /// <summary>
        /// Null until the first AddSearcher/AddSelector call; those methods test it to decide
        /// whether the panes still have to be built.
        /// </summary>
        private RadSplitContainer _radSplitContainerSearcher;
        private RadSplitContainer _radSplitContainerSelector;
        public RadPane radPaneSearcher;
        /// <summary>
        /// Keeps the pin state between RemoveSearcher and AddSearcher. It starts true, so the first
        /// Add shows the pane pinned; the selector flag works the same way.
        /// </summary>
        private bool _radPanSearcherPinnedValue = true;
        public RadPane radPaneSelector;
        private bool _radPanSelectorPinnedValue = true;

        #region Costruttori

        public WpfDockingControl()
        {
            this.InitializeComponent();
        }

        #endregion

        #region Main Panel Control Management Methods
        /// <summary>
        /// Add a control to the Form main panel
        /// </summary>
        /// <param name="control"></param>
        public void AddWpfControlToMainPanel(UserControl control)
        {
            // Replaces whatever the main pane held before, including a previously hosted Windows
            // Forms control.
            this.radPaneMain.Content = control;
        }

        /// <summary>
        /// Add a control to the Form main panel
        /// </summary>
        /// <param name="control"></param>
        public void AddWindowsFormControlToMainPanel(System.Windows.Forms.Control control)
        {
            // A Windows Forms control cannot be WPF content directly, so it is wrapped in a host
            // that becomes the main pane content.
            WindowsFormsHost host = new WindowsFormsHost();
            host.Child = control;
            
            this.radPaneMain.Content = host;
        }

        #endregion

        #region Validator Management Methods
        /// <summary>
        /// Add a Validator
        /// </summary>
        public void AddValidator(UserControl control)
        {
            // Content is set only while the validator pane is empty, so a second call keeps the
            // first control; the panel is shown either way.
            if (this.radSplitContainerValidator != null
                && this.radPaneValidator.Content == null)
            {
                this.radPaneValidator.Content = control;
            }

            ShowValidator(true);
        }

        /// <summary>
        /// Show/Hoide Validator Panel
        /// </summary>
        public void ShowValidator(bool show)
        {
            // The container is added only if it is not already in the docking items, so repeated
            // calls add it once.
            if (show)
            {
                //Aggiungo il pannello Validator se non è già presente
                if (!this.radDockingGUIMaster.Items.Contains(this.radSplitContainerValidator))
                {
                    this.radDockingGUIMaster.Items.Add(this.radSplitContainerValidator);
                }

                if (OnPanePinChanged != null)
                    OnPanePinChanged(GUIMasterPanes.Validator, true);
            }
            else
            {
                RemoveValidator();
            }
        }

        /// <summary>
        /// Remove Validator
        /// </summary>
        public void RemoveValidator()
        {
            // The event is raised with false even when there is no container to remove.
            if (this.radSplitContainerValidator != null)
            {
                this.radDockingGUIMaster.Items.Remove(this.radSplitContainerValidator);
            }

            if (OnPanePinChanged != null)
                OnPanePinChanged(GUIMasterPanes.Validator, false);
        }

        #endregion

        #region Searcher Managment Methods
        /// <summary>
        /// Add Searcher
        /// </summary>
        public void AddSearcher(UserControl searcher)
        {
            // Runs on the first call only and builds a pane that cannot float, cannot be closed
            // and has no context menu, docked right at width 290. On later calls this block is
            // skipped, so the searcher argument is ignored and the first control stays.
            if (_radSplitContainerSearcher == null)
            {
                this.radPaneSearcher = new RadPane();
                this.radPaneSearcher.Name = _paneNameSearcher;
                this.radPaneSearcher.ContextMenuTemplate = null;
                this.radPaneSearcher.CanFloat = false;
                this.radPaneSearcher.CanUserClose = false;
                this.radPaneSearcher.CanDockInDocumentHost = false;
                this.radPaneSearcher.Content = searcher;


                RadPaneGroup radPaneGroupSearcher = new RadPaneGroup();
                _radSplitContainerSearcher = new RadSplitContainer();
                _radSplitContainerSearcher.InitialPosition = DockState.DockedRight;
                _radSplitContainerSearcher.Width = 290;

                radPaneGroupSearcher.Items.Add(this.radPaneSearcher);
                _radSplitContainerSearcher.Items.Add(radPaneGroupSearcher);
            }
            if (!this.radDockingGUIMaster.Items.Contains(this._radSplitContainerSearcher))
            {
                this.radDockingGUIMaster.Items.Add(this._radSplitContainerSearcher);
            }

            // Restores the pin state saved by RemoveSearcher. Example: the user unpins,
            // RemoveSearcher stores false, and the next AddSearcher sets IsPinned false and raises
            // (Searcher, false).
            radPaneSearcher.IsPinned = _radPanSearcherPinnedValue;

            if (OnPanePinChanged != null)
                OnPanePinChanged(GUIMasterPanes.Searcher, _radPanSearcherPinnedValue);
        }

        /// <summary>
        /// Remove Searcher
        /// </summary>
        public void RemoveSearcher()
        {
            if (this._radSplitContainerSearcher != null)
            {
                // Saves the current pin state for the next AddSearcher, then pins the pane before
                // its container leaves the docking items.
                _radPanSearcherPinnedValue = radPaneSearcher.IsPinned;
                radPaneSearcher.IsPinned = true;

                this.radDockingGUIMaster.Items.Remove(this._radSplitContainerSearcher);                
            }

            if (OnPanePinChanged != null)
                OnPanePinChanged(GUIMasterPanes.Searcher, false);
        }

        #endregion

        #region Selector Managment Methods
        /// <summary>
        /// Add Selector
        /// </summary>
        public void AddSelector(UserControl selector)
        {
            // Works like AddSearcher: built once, docked left at width 265, and later calls keep
            // the first selector control.
            if (this._radSplitContainerSelector == null)
            {
                this.radPaneSelector = new RadPane();
                this.radPaneSelector.Name = _paneNameSelector;
                this.radPaneSelector.ContextMenuTemplate = null;
                this.radPaneSelector.CanFloat = false;
                this.radPaneSelector.CanUserClose = false;
                this.radPaneSelector.CanDockInDocumentHost = false;
                this.radPaneSelector.Content = selector;

                RadPaneGroup radPaneGroupSelector = new RadPaneGroup();
                _radSplitContainerSelector = new RadSplitContainer();
                _radSplitContainerSelector.InitialPosition = DockState.DockedLeft;
                _radSplitContainerSelector.Width = 265;

                radPaneGroupSelector.Items.Add(this.radPaneSelector);
                _radSplitContainerSelector.Items.Add(radPaneGroupSelector);
            }
            if (!this.radDockingGUIMaster.Items.Contains(_radSplitContainerSelector))
            {
                this.radDockingGUIMaster.Items.Add(this._radSplitContainerSelector);
            }

            radPaneSelector.IsPinned = _radPanSelectorPinnedValue;

            if (OnPanePinChanged != null)
                OnPanePinChanged(GUIMasterPanes.Selector, _radPanSelectorPinnedValue);

            
        }

        /// <summary>
        /// Remove Selector
        /// </summary>
        public void RemoveSelector()
        {
            if (this._radSplitContainerSelector != null)
            {
                // Saves the pin state for AddSelector and pins the pane before detaching, as
                // RemoveSearcher does.
                _radPanSelectorPinnedValue = radPaneSelector.IsPinned;
                radPaneSelector.IsPinned = true;

                this.radDockingGUIMaster.Items.Remove(this._radSplitContainerSelector);
            }

            if (OnPanePinChanged != null)
                OnPanePinChanged(GUIMasterPanes.Selector, false);
        }
        #endregion

        /// <summary>
        /// Sets pane titles from localized strings. The searcher and selector panes are null until
        /// their first Add, so they get a title only if they were built before this runs.
        /// </summary>
        public void Localize()
        {
            if (this.radPaneValidator != null)
            {
                this.radPaneValidator.Title = GenericUtilities.GetString("mainForm.caption.infoAndErrors");
            }

            if (this.radPaneSearcher != null)
            {
                this.radPaneSearcher.Title = GenericUtilities.GetString("mainForm.caption.networkSearch");
            }

            if (this.radPaneSelector != null)
            {
                this.radPaneSelector.Title = GenericUtilities.GetString("mainForm.caption.deviceSelector");
            }
        }

        #region Pane Pin/Unpin Handling
        private void radDockingGUIMaster_Pin(object sender, StateChangeEventArgs e)
        {
            if (OnPanePinChanged != null)
            {
                // Only the first pane in the event's collection is reported, mapped from its Name
                // to a GUIMasterPanes value.
                System.Collections.IEnumerator en = e.Panes.GetEnumerator();
                en.MoveNext();
                OnPanePinChanged(this.GetSelectedPane(((RadPane)en.Current).Name), true);
            }
        }

        private void radDockingGUIMaster_Unpin(object sender, StateChangeEventArgs e)
        {
            if (OnPanePinChanged != null)
            {
                System.Collections.IEnumerator en = e.Panes.GetEnumerator();
                en.MoveNext();
                OnPanePinChanged(this.GetSelectedPane(((RadPane)en.Current).Name), false);
            }
        }

        /// <summary>
        /// Matches the name against the pane-name constants; any other name, or null, yields
        /// Unknown.
        /// </summary>
        private GUIMasterPanes GetSelectedPane(string paneName)
        {
            switch(paneName)
            {
                case _paneNameSearcher:
                    return GUIMasterPanes.Searcher;
                case _paneNameValidator:
                    return GUIMasterPanes.Validator;
                case _paneNameSelector:
                    return GUIMasterPanes.Selector;
            }

            return GUIMasterPanes.Unknown;
        }
        #endregion
    }
}
