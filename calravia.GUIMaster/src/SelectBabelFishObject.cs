/*
 * Shows the given FormObject list in a grid and lets the user confirm exactly one row, whose Obj
 * then becomes SelectedObject. The grid is bound to the caller's list itself, so the Selected
 * flags that the OK handler filters are the ones edited in the grid. With KeyPreview on, the form
 * sees Enter first and runs the same OK path. Cancel closes with DialogResult.Cancel and leaves
 * SelectedObject null. FormObject is the row type, and its property names match the grid's column
 * keys.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using CalraVia.Protocol.ProtocolManager;
using calravia.GUIMaster.Utilities;
using Calravia.ModBusLibrary;

namespace calravia.GUIMaster
{
    public class SelectBabelFishObject : DevComponents.DotNetBar.Office2007Form
    {
        /// <summary>
        /// This is the caller's list, not a copy: it is both the grid's data source and what the OK
        /// handler scans.
        /// </summary>
        readonly List<FormObject> _mh200s;

        /// <summary>
        /// Null until OK succeeds with one checked row; callers read it through SelectedObject
        /// after the dialog closes.
        /// </summary>
        object _selectedObject = null;

        private IContainer components = null;
        private Splitter splitter1;
        private TableLayoutPanel tableLayoutPanelCtrl;
        private Janus.Windows.EditControls.UIButton uiButtonOK;
        private Janus.Windows.EditControls.UIButton uiButtonCancel;
        private Panel panelMain;
        private Janus.Windows.EditControls.UIGroupBox uiGroupBox;
        private Panel panelInfo;
        private Label labelHelp;
        private Label label3;
        internal Janus.Windows.GridEX.GridEX nodeGrid;

        #region FormControlsMethod

        /// <summary>
        /// Order matters here: the controls exist only after InitializeComponent, and SetText needs
        /// the grid columns loaded from the design-time layout. The Size set here replaces the
        /// designer's client size.
        /// </summary>
        public SelectBabelFishObject(List<FormObject> mh200s)
        {
            _mh200s = mh200s;

            InitializeComponent();

            ShowInTaskbar = false;

            InitializeTags();

            SetText();

            Size = new Size(678, 600);

            calravia.GUIMaster.Utilities.GenericUtilities.ThemeParser.ApplyTheme(this);

            nodeGrid.DataSource = _mh200s;
        }

        #endregion


        #region GraphicalMethod
        private void InitializeTags()
        {
            Tag = "standardForm/mainOffice2007Form";
            splitter1.Tag = "standardForm/splitter";
            panelInfo.Tag = "standardForm/panelInfo";
            tableLayoutPanelCtrl.Tag = "standardForm/tableLayoutPanel";
            uiGroupBox.Tag = "standardForm/groupBox";
        }

        /// <summary>
        /// Underscores become spaces, so a name like My_App shows as My App. Captions are looked up
        /// by column key, so these five keys must match the keys in the grid layout.
        /// </summary>
        internal void SetText()
        {
            Text = AppAttributes.SoftwareFriendlyName.Replace('_', ' ');
            uiGroupBox.Text = GenericUtilities.GetString("selectBabelFishObject.groupBox.text").Replace('_', ' '); ;
            uiButtonOK.Text = GenericUtilities.GetString("genericText.ok");
            uiButtonCancel.Text = GenericUtilities.GetString("genericText.cancel");
            labelHelp.Text = GenericUtilities.GetString("selectBabelFishObject.help.text");


            nodeGrid.RootTable.Columns["Selected"].Caption = GenericUtilities.GetString("selectBabelFishObject.col.Selected");
            nodeGrid.RootTable.Columns["UnivocalCode"].Caption = GenericUtilities.GetString("selectBabelFishObject.col.UnivocalCode");
            nodeGrid.RootTable.Columns["UserDescription"].Caption = GenericUtilities.GetString("selectBabelFishObject.col.UserDescription");
            nodeGrid.RootTable.Columns["MacAddress"].Caption = GenericUtilities.GetString("selectBabelFishObject.col.MacAddress");
            nodeGrid.RootTable.Columns["LanIpAddress"].Caption = GenericUtilities.GetString("selectBabelFishObject.col.LanIpAddress");
        }

        #endregion

        public object SelectedObject
        {
            get { return _selectedObject; }
        }

        #region controlsEvents
        private void uiButtonCancel_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            Close();
        }

        private void uiButtonOK_Click(object sender, EventArgs e)
        {
            IEnumerable<FormObject> collection = _mh200s.Where(mh200 => mh200.Selected);
            List<FormObject> mh200Selected = collection.ToList();

            // Zero checked rows and several checked rows both fail here. With two checked, Count
            // is 2, so a message box shows and the dialog stays open for the user to change the
            // selection.
            if (mh200Selected.Count != 1)
            {
                MessageBox.Show(this,
                                GenericUtilities.GetString("selectBabelFishObject.msgBox.text"),
                                GenericUtilities.GetString("selectMh200.msgBox.caption"),
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Asterisk);
            }
            else
            {
                // Only the wrapped Obj is handed back, not the FormObject row.
                _selectedObject = mh200Selected[0].Obj;

                DialogResult = DialogResult.OK;
                Close();
            }


        }
        #endregion

        private void NewProjectForm_KeyPress(object sender, KeyPressEventArgs e)
        {
            // Keys.Enter converted to a char is carriage return (13), which is what KeyPress
            // reports for Enter. When the OK button is disabled, Enter does nothing.
            if (e.KeyChar != Convert.ToChar(Keys.Enter)) return;
            if (uiButtonOK.Enabled)
                uiButtonOK_Click(uiButtonOK, null);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            Janus.Windows.GridEX.GridEXLayout nodeGrid_DesignTimeLayout = new Janus.Windows.GridEX.GridEXLayout();
            ComponentResourceManager resources = new ComponentResourceManager(typeof(SelectBabelFishObject));
            this.splitter1 = new Splitter();
            this.uiButtonOK = new Janus.Windows.EditControls.UIButton();
            this.uiButtonCancel = new Janus.Windows.EditControls.UIButton();
            this.tableLayoutPanelCtrl = new TableLayoutPanel();
            this.panelMain = new Panel();
            this.uiGroupBox = new Janus.Windows.EditControls.UIGroupBox();
            this.nodeGrid = new Janus.Windows.GridEX.GridEX();
            this.panelInfo = new Panel();
            this.labelHelp = new Label();
            this.label3 = new Label();
            this.tableLayoutPanelCtrl.SuspendLayout();
            this.panelMain.SuspendLayout();
            ((ISupportInitialize)(this.uiGroupBox)).BeginInit();
            this.uiGroupBox.SuspendLayout();
            ((ISupportInitialize)(this.nodeGrid)).BeginInit();
            this.panelInfo.SuspendLayout();
            this.SuspendLayout();
            // 
            // splitter1
            // 
            this.splitter1.BackColor = Color.FromArgb(255, 102, 34);
            this.splitter1.Dock = DockStyle.Bottom;
            this.splitter1.Enabled = false;
            this.splitter1.Location = new Point(0, 523);
            this.splitter1.Name = "splitter1";
            this.splitter1.Size = new Size(672, 3);
            this.splitter1.TabIndex = 27;
            this.splitter1.TabStop = false;
            // 
            // uiButtonOK
            // 
            this.uiButtonOK.Anchor = AnchorStyles.None;
            this.uiButtonOK.Font = new Font("Tahoma", 8.25F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.uiButtonOK.Location = new Point(463, 12);
            this.uiButtonOK.Name = "uiButtonOK";
            this.uiButtonOK.Office2007ColorScheme = Janus.Windows.UI.Office2007ColorScheme.Silver;
            this.uiButtonOK.ShowFocusRectangle = false;
            this.uiButtonOK.Size = new Size(100, 25);
            this.uiButtonOK.TabIndex = 1;
            this.uiButtonOK.Text = "$Conferm";
            this.uiButtonOK.VisualStyle = Janus.Windows.UI.VisualStyle.Office2007;
            this.uiButtonOK.Click += new EventHandler(this.uiButtonOK_Click);
            // 
            // uiButtonCancel
            // 
            this.uiButtonCancel.Anchor = AnchorStyles.None;
            this.uiButtonCancel.Font = new Font("Tahoma", 8.25F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.uiButtonCancel.Location = new Point(569, 12);
            this.uiButtonCancel.Name = "uiButtonCancel";
            this.uiButtonCancel.Office2007ColorScheme = Janus.Windows.UI.Office2007ColorScheme.Silver;
            this.uiButtonCancel.ShowFocusRectangle = false;
            this.uiButtonCancel.Size = new Size(100, 25);
            this.uiButtonCancel.TabIndex = 2;
            this.uiButtonCancel.Text = "$Annula";
            this.uiButtonCancel.VisualStyle = Janus.Windows.UI.VisualStyle.Office2007;
            this.uiButtonCancel.Click += new EventHandler(this.uiButtonCancel_Click);
            // 
            // tableLayoutPanelCtrl
            // 
            this.tableLayoutPanelCtrl.BackColor = Color.WhiteSmoke;
            this.tableLayoutPanelCtrl.BackgroundImageLayout = ImageLayout.Stretch;
            this.tableLayoutPanelCtrl.ColumnCount = 5;
            this.tableLayoutPanelCtrl.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.tableLayoutPanelCtrl.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanelCtrl.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanelCtrl.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanelCtrl.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanelCtrl.Controls.Add(this.uiButtonOK, 1, 0);
            this.tableLayoutPanelCtrl.Controls.Add(this.uiButtonCancel, 4, 0);
            this.tableLayoutPanelCtrl.Dock = DockStyle.Bottom;
            this.tableLayoutPanelCtrl.Location = new Point(0, 526);
            this.tableLayoutPanelCtrl.Name = "tableLayoutPanelCtrl";
            this.tableLayoutPanelCtrl.RowCount = 1;
            this.tableLayoutPanelCtrl.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.tableLayoutPanelCtrl.Size = new Size(672, 50);
            this.tableLayoutPanelCtrl.TabIndex = 26;
            // 
            // panelMain
            // 
            this.panelMain.BackColor = Color.Transparent;
            this.panelMain.Controls.Add(this.uiGroupBox);
            this.panelMain.Dock = DockStyle.Fill;
            this.panelMain.Location = new Point(0, 0);
            this.panelMain.Name = "panelMain";
            this.panelMain.Padding = new Padding(25, 20, 25, 25);
            this.panelMain.Size = new Size(672, 523);
            this.panelMain.TabIndex = 28;
            // 
            // uiGroupBox
            // 
            this.uiGroupBox.Controls.Add(this.nodeGrid);
            this.uiGroupBox.Controls.Add(this.panelInfo);
            this.uiGroupBox.Dock = DockStyle.Fill;
            this.uiGroupBox.Font = new Font("Tahoma", 9F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            this.uiGroupBox.Location = new Point(25, 20);
            this.uiGroupBox.Name = "uiGroupBox";
            this.uiGroupBox.Office2007ColorScheme = Janus.Windows.UI.Office2007ColorScheme.Default;
            this.uiGroupBox.Padding = new Padding(16, 10, 16, 18);
            this.uiGroupBox.Size = new Size(622, 478);
            this.uiGroupBox.TabIndex = 0;
            this.uiGroupBox.Text = "uiGroupBox";
            this.uiGroupBox.VisualStyle = Janus.Windows.UI.Dock.PanelVisualStyle.Office2007;
            // 
            // nodeGrid
            // 
            this.nodeGrid.AllowColumnDrag = false;
            this.nodeGrid.AlternatingRowFormatStyle.BackColor = Color.Empty;
            this.nodeGrid.AutomaticSort = false;
            this.nodeGrid.BackColor = Color.WhiteSmoke;
            this.nodeGrid.CellToolTip = Janus.Windows.GridEX.CellToolTip.TruncatedText;
            this.nodeGrid.ColumnAutoResize = true;
            this.nodeGrid.ControlStyle.ControlTextColor = Color.Black;
            nodeGrid_DesignTimeLayout.LayoutString = resources.GetString("nodeGrid_DesignTimeLayout.LayoutString");
            this.nodeGrid.DesignTimeLayout = nodeGrid_DesignTimeLayout;
            this.nodeGrid.Dock = DockStyle.Bottom;
            this.nodeGrid.FocusCellFormatStyle.BackColor = Color.LightGray;
            this.nodeGrid.FocusStyle = Janus.Windows.GridEX.FocusStyle.Solid;
            this.nodeGrid.Font = new Font("Tahoma", 9F);
            this.nodeGrid.GridLineColor = Color.DimGray;
            this.nodeGrid.GridLineStyle = Janus.Windows.GridEX.GridLineStyle.Solid;
            this.nodeGrid.GroupByBoxVisible = false;
            this.nodeGrid.HideSelection = Janus.Windows.GridEX.HideSelection.Highlight;
            this.nodeGrid.Location = new Point(19, 96);
            this.nodeGrid.Margin = new Padding(15);
            this.nodeGrid.Name = "nodeGrid";
            this.nodeGrid.Office2007ColorScheme = Janus.Windows.GridEX.Office2007ColorScheme.Silver;
            this.nodeGrid.RowFormatStyle.BackColor = Color.WhiteSmoke;
            this.nodeGrid.RowFormatStyle.BackColorGradient = Color.Gainsboro;
            this.nodeGrid.RowFormatStyle.BackgroundGradientMode = Janus.Windows.GridEX.BackgroundGradientMode.Vertical;
            this.nodeGrid.RowFormatStyle.FontBold = Janus.Windows.GridEX.TriState.False;
            this.nodeGrid.SelectedFormatStyle.BackColor = Color.LightGray;
            this.nodeGrid.SelectedFormatStyle.FontBold = Janus.Windows.GridEX.TriState.False;
            this.nodeGrid.SelectedInactiveFormatStyle.BackColor = Color.WhiteSmoke;
            this.nodeGrid.Size = new Size(584, 361);
            this.nodeGrid.TabIndex = 7;
            this.nodeGrid.TableHeaderFormatStyle.BackColor = Color.WhiteSmoke;
            this.nodeGrid.TableHeaderFormatStyle.BackColorGradient = Color.Gainsboro;
            this.nodeGrid.TableHeaderFormatStyle.BackgroundGradientMode = Janus.Windows.GridEX.BackgroundGradientMode.Office2007;
            this.nodeGrid.TableHeaderFormatStyle.FontBold = Janus.Windows.GridEX.TriState.False;
            this.nodeGrid.TableHeaderFormatStyle.ForeColor = Color.OrangeRed;
            this.nodeGrid.ThemedAreas = Janus.Windows.GridEX.ThemedArea.None;
            this.nodeGrid.TreeLineColor = Color.DimGray;
            this.nodeGrid.UpdateMode = Janus.Windows.GridEX.UpdateMode.CellUpdate;
            this.nodeGrid.VisualStyle = Janus.Windows.GridEX.VisualStyle.Office2007;
            this.nodeGrid.VisualStyleAreas.CheckBoxStyle = Janus.Windows.GridEX.VisualStyle.Office2007;
            // 
            // panelInfo
            // 
            this.panelInfo.BackgroundImageLayout = ImageLayout.Stretch;
            this.panelInfo.BorderStyle = BorderStyle.FixedSingle;
            this.panelInfo.Controls.Add(this.labelHelp);
            this.panelInfo.Controls.Add(this.label3);
            this.panelInfo.Location = new Point(19, 19);
            this.panelInfo.Name = "panelInfo";
            this.panelInfo.Size = new Size(581, 59);
            this.panelInfo.TabIndex = 6;
            // 
            // labelHelp
            // 
            this.labelHelp.BackColor = Color.Transparent;
            this.labelHelp.Dock = DockStyle.Left;
            this.labelHelp.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.labelHelp.ForeColor = Color.Black;
            this.labelHelp.ImageAlign = ContentAlignment.TopRight;
            this.labelHelp.Location = new Point(0, 0);
            this.labelHelp.Name = "labelHelp";
            this.labelHelp.Padding = new Padding(5);
            this.labelHelp.Size = new Size(532, 57);
            this.labelHelp.TabIndex = 4;
            this.labelHelp.Text = "$Inserire nome progetto";
            // 
            // label3
            // 
            this.label3.BackColor = Color.Transparent;
            this.label3.Dock = DockStyle.Fill;
            this.label3.ForeColor = Color.Black;
            this.label3.ImageAlign = ContentAlignment.TopRight;
            this.label3.Location = new Point(0, 0);
            this.label3.Name = "label3";
            this.label3.Size = new Size(579, 57);
            this.label3.TabIndex = 5;
            // 
            // SelectBabelFishObject
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(672, 576);
            this.ControlBox = false;
            this.Controls.Add(this.panelMain);
            this.Controls.Add(this.splitter1);
            this.Controls.Add(this.tableLayoutPanelCtrl);
            this.DoubleBuffered = true;
            this.EnableGlass = false;
            this.FormBorderStyle = FormBorderStyle.FixedToolWindow;
            this.KeyPreview = true;
            this.Name = "SelectBabelFishObject";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "ModBasNodesForm";
            this.KeyPress += new KeyPressEventHandler(this.NewProjectForm_KeyPress);
            this.tableLayoutPanelCtrl.ResumeLayout(false);
            this.panelMain.ResumeLayout(false);
            ((ISupportInitialize)(this.uiGroupBox)).EndInit();
            this.uiGroupBox.ResumeLayout(false);
            ((ISupportInitialize)(this.nodeGrid)).EndInit();
            this.panelInfo.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion
    }

    /// <summary>
    /// One grid row: the display strings fill the columns of the same names, Selected holds the
    /// row's check state, and Obj is what the dialog returns.
    /// </summary>
    public class FormObject
    {
        public Object Obj { get; set; }

        public bool Selected { set; get; }

        public string LanIpAddress { set; get; }

        public string UserDescription { set; get; }

        public string MacAddress { set; get; }

        public string UnivocalCode { set; get; }

        public FormObject()
        {
            Selected = false;
        }
    }
}
