/*
 * Manages what an SDCControl shows through its two table layout panels. The outer sdcLayoutPanel
 * receives the navigation control at cell (0,1). The inner controlArea is rebuilt by
 * AddControlStepToLayout for each step from that step's Layout. A single SplitContainer, created
 * once, is reused for splitter columns across steps. The control's Closed and Minimized events are
 * relayed as SdcClosed and SdcMinimized until Dispose detaches them and disposes the control.
 */
using System.Windows.Forms;
using CalraVia.Core.Exceptions;
using CalraVia.SDC.Gui;
using CalraVia.SDC.Localization;
using CalraVia.SDC.Model;
using CalraVia.SDC.Utility;

namespace CalraVia.SDC.Manager {
    internal class SDCControlManager {
        // eventi
        internal event System.EventHandler SdcClosed;
        internal event System.EventHandler SdcMinimized;

        //property
        internal SDCControl Sdc {
            get { return _sdc; }
        }

        //costanti
        private readonly TableLayoutPanel _sdcLayoutPanel;
        private readonly TableLayoutPanel _controlArea;

        //variabili private
        private SDCControl _sdc;
        /// <summary>
        /// Built once in the constructor and reused each time a step with a splitter column is laid
        /// out; its panels are emptied at the start of every rebuild.
        /// </summary>
        private SplitContainer _theSplitContainer;

        internal SDCControlManager(SDCControl sdc) {
            // Both panels must already exist on the control, since every layout method works on
            // them directly.
            if (sdc == null || sdc.sdcLayoutPanel == null || sdc.controlArea == null) {
                throw new BTException(Localize.GetString("err.internalError"));
            }
            _controlArea = sdc.controlArea;
            _sdcLayoutPanel = sdc.sdcLayoutPanel;
            _sdc = sdc;
            _sdc.Dock = DockStyle.Fill;
            _sdc.Closed += _sdc_Closed;
            _sdc.Minimized += _sdc_Minimized;
            InitSplitContainer();
        }

        private void _sdc_Minimized(object sender, System.EventArgs e) {
            if (SdcMinimized != null) {
                SdcMinimized(sender, e);
            }
        }

        private void _sdc_Closed(object sender, System.EventArgs e) {
            if (SdcClosed != null) {
                SdcClosed(sender, e);
            }
        }

        private void InitSplitContainer() {
            _theSplitContainer = new SplitContainer();
            _theSplitContainer.TabStop = false;
            _theSplitContainer.Dock = DockStyle.Fill;
            _theSplitContainer.Margin = new Padding(3);
        }

        internal void SetControlAreaRowSpan(int rowSpan) {
            _sdcLayoutPanel.SetRowSpan(_controlArea, rowSpan);
        }

        internal void ClearColumnsStyle() {
            _controlArea.ColumnStyles.Clear();
        }

        internal void SetColumnCount(int columnNumber) {
            _controlArea.ColumnCount = columnNumber;
        }

        internal void AddColumnStyle(ColumnStyle columnStyle) {
            _controlArea.ColumnStyles.Add(columnStyle);
        }

        internal void AddColumnStyle(SizeType sizeType, float width) {
            AddColumnStyle(new ColumnStyle(sizeType, width));
        }

        internal void AddControl(Control ctrl, int column, int row) {
            _controlArea.Controls.Add( ctrl, column, row);
        }

        internal void AddControl(Control ctrl, int column) {
            _controlArea.Controls.Add(ctrl, column, 0);
        }

        internal void AddSplitContainer(SplitContainer c, int column) {
            _controlArea.Controls.Add(c, column, 0);
        }

        internal void RemoveSplitContainer(SplitContainer c) {
            _controlArea.Controls.Remove(c);
        }

        internal void ClearControls() {
            _controlArea.Controls.Clear();
        }

        internal int GetControlAreaWidth() {
            return _controlArea.Width;
        }

        internal void AddNavigationControl(UserControl _navigationElement) {
            _sdcLayoutPanel.Controls.Add(_navigationElement, 0, 1);
        }

        internal void Show() {
            _sdc.Visible = true;
        }

        internal void Hide() {
            _sdc.Visible = false;
        }

        // Aggiunge alla tabella di layout del componente il contenuto compreso che serve a mostrare gli step di quel componente
        internal void AddControlStepToLayout(Step s, SDCComponentManager componentManager) {
            // tabIndex runs across the whole step, splitter panels included, so focus order
            // follows column order; for example, a plain column followed by a splitter gives tab
            // indexes 0, 1 and 2.
            int tabIndex = 0;
            // Layout is suspended while the area is emptied and refilled. The old controls are
            // taken out of the split panels before the area itself is cleared.
            _sdc.SuspendLayout();
            SDCUtility.RemoveSplitControlControls(_theSplitContainer);
            ClearControls();
            UserControl ctrl = null;
            ClearColumnsStyle();

            // Columns are read by their Order value from 0 to num-1, not by Id, so each cell index
            // i matches the column's declared position.
            int num = s.Layout.GetNumberOfColumns();			// numero colonne
            SetColumnCount(num);

            for (int i = 0; i < num; i++) {
                Column c = s.Layout.GetColumnByPosition(i);

                // Only a percentage width maps to Percent, and any other width type is taken as
                // pixels; for example, Width 30 with Percentuage gives a 30% column.
                SizeType colType = c.WType == WidthType.Percentuage ? SizeType.Percent : SizeType.Absolute;
                AddColumnStyle(colType, c.Width);

                // Se è una colonna splittata aggiungo uno splitter panel nella matrice di layout
                if (c is SplitterColumn) {
                    SplitterColumn sc = c as SplitterColumn;
                    AddSplitContainer(_theSplitContainer, i);

                    ctrl = componentManager.GetComponent(s.GetSDCComponentIdFromColumnId(sc.Panel1Id)).TheControl;

                    if (ctrl != null) {
                        ctrl.Dock = DockStyle.Fill;
                        ctrl.TabIndex = tabIndex++;
                        _theSplitContainer.Panel1.Controls.Add(ctrl);
                    }

                    ctrl = componentManager.GetComponent(s.GetSDCComponentIdFromColumnId(sc.Panel2Id)).TheControl;
                    if (ctrl != null) {
                        ctrl.Dock = DockStyle.Fill;
                        ctrl.TabIndex = tabIndex++;
                        _theSplitContainer.Panel2.Controls.Add(ctrl);
                    }

                    // Sized after both panels are filled, using the control area's current width;
                    // continue then skips the plain-column path.
                    SDCUtility.FormatSplitContainer(_theSplitContainer, sc, GetControlAreaWidth());
                    continue;
                }
                // Aggiungo direttamente le funzionalità
                ctrl = componentManager.GetComponent(s.GetSDCComponentIdFromColumnId(c.Id)).TheControl;
                // A column with no control keeps its column style, so the cell stays empty but
                // still takes its width.
                if (ctrl == null) {
                    continue;
                }
                ctrl.Dock = DockStyle.Fill;
                ctrl.TabIndex = tabIndex++;
                AddControl(ctrl, i);
            }
            _sdc.ResumeLayout();
        }

        internal void SetSingleStepLayout() {
            // Stretches the control area over two rows of the outer panel; navigation controls are
            // placed in row 1 of that panel.
            SetControlAreaRowSpan(2);
        }

        /// <summary>
        /// Detaches the relays before disposing, then clears _sdc, so Sdc returns null afterwards.
        /// </summary>
        internal void Dispose() {
            if (_sdc != null) {
                _sdc.Closed -= _sdc_Closed;
                _sdc.Minimized -= _sdc_Minimized;
                _sdc.Dispose();
                _sdc = null;
            }
        }

        /// <summary>
        /// Tab and wizard layouts are placed the same way; the only difference is which control
        /// NavigationControl returns.
        /// </summary>
        internal void SetTabLayout(NavigationManager navigationManager) {
            AddNavigationControl(navigationManager.NavigationControl);
        }

        internal void SetWizardLayout(NavigationManager navigationManager) {
            AddNavigationControl(navigationManager.NavigationControl);
        }
    }
}
