// Stand-in for Janus.Windows.GridEX (Janus Systems GridEX grid control), which no registry serves.
// It shows an unbound grid, or a list bound through DataSource with the columns of its layout, in a WinForms
// DataGridView and offers only the members this program calls; the style properties are kept and not drawn.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;

namespace Janus.Windows.GridEX
{
    public enum BoundMode { Bound, Unbound }
    public enum RowType { Record, GroupHeader, NewRecord }
    public enum EditMode { EditOff, EditOn }
    public enum EditType { NoEdit, TextBox, MultiColumnCombo, TextBoxWithEllipsisButton, CalendarCombo, CheckBox }
    public enum ColumnType { Text, Image, CheckBox }
    public enum ButtonStyle { NoButton, Ellipsis, ButtonCell }
    public enum CellButtonDisplayMode { Always, MouseOver }
    public enum CellToolTip { NoToolTip, TruncatedText }
    public enum FocusStyle { None, Solid }
    public enum GridLineStyle { None, Solid }
    public enum HideSelection { Highlight }
    public enum Office2007ColorScheme { Default, Blue, Silver, Black }
    public enum BackgroundGradientMode { NoGradient, Vertical, Office2007 }
    public enum TriState { Empty, True, False }
    public enum ThemedArea { None }
    public enum UpdateMode { RowUpdate, CellUpdate }
    public enum VisualStyle { Standard, Office2007 }

    public delegate void ColumnActionEventHandler(object sender, ColumnActionEventArgs e);
    public delegate void SizingColumnEventHandler(object sender, SizingColumnEventArgs e);
    public delegate void RowLoadEventHandler(object sender, RowLoadEventArgs e);
    public delegate void EditingCellEventHandler(object sender, EditingCellEventArgs e);
    public delegate void UpdatingCellEventHandler(object sender, UpdatingCellEventArgs e);

    public class ColumnActionEventArgs : EventArgs
    {
        public ColumnActionEventArgs(GridEXColumn column) { Column = column; }
        public GridEXColumn Column { get; private set; }
    }

    public class SizingColumnEventArgs : EventArgs
    {
        public SizingColumnEventArgs(GridEXColumn column, int proposedWidth) { Column = column; ProposedWidth = proposedWidth; }
        public GridEXColumn Column { get; private set; }
        public int ProposedWidth { get; set; }
    }

    public class RowLoadEventArgs : EventArgs
    {
        public RowLoadEventArgs(GridEXRow row) { Row = row; }
        public GridEXRow Row { get; private set; }
    }

    public class EditingCellEventArgs : EventArgs
    {
        public EditingCellEventArgs(GridEXColumn column, object value) { Column = column; Value = value; }
        public GridEXColumn Column { get; private set; }
        public object Value { get; private set; }
        public bool Cancel { get; set; }
    }

    public class UpdatingCellEventArgs : EventArgs
    {
        public UpdatingCellEventArgs(GridEXColumn column, object initialValue, object value) { Column = column; InitialValue = initialValue; Value = value; }
        public GridEXColumn Column { get; private set; }
        public object InitialValue { get; private set; }
        public object Value { get; set; }
        public bool Cancel { get; set; }
    }

    public class GridEXFormatStyle
    {
        public Color BackColor { get; set; }
        public Color ForeColor { get; set; }
        public Color BackColorGradient { get; set; }
        public BackgroundGradientMode BackgroundGradientMode { get; set; }
        public TriState FontBold { get; set; }
    }

    public class GridEXControlStyle
    {
        public Color ControlTextColor { get; set; }
    }

    public class GridEXVisualStyleAreas
    {
        public VisualStyle CheckBoxStyle { get; set; }
    }

    /// <summary>
    /// The columns of a grid, written in LayoutString as
    /// &lt;GridEXLayoutData&gt;&lt;AllowEdit&gt;True&lt;/AllowEdit&gt;&lt;RootTable&gt;&lt;Columns&gt;&lt;Column0&gt;&lt;Key/&gt;&lt;Caption/&gt;&lt;DataMember/&gt;&lt;ColumnType/&gt;&lt;EditType/&gt;&lt;/Column0&gt;...
    /// </summary>
    public class GridEXLayout
    {
        public string LayoutString { get; set; }
    }

    public class GridEXValueListItem
    {
        public GridEXValueListItem(object value, string text, string imageKey) { Value = value; Text = text; ImageKey = imageKey; }
        public object Value { get; private set; }
        public string Text { get; private set; }
        public string ImageKey { get; private set; }
    }

    public class GridEXValueListItemCollection : List<GridEXValueListItem>
    {
    }

    /// <summary>A column; once added to a grid it drives a DataGridView column.</summary>
    public class GridEXColumn
    {
        private string _caption;
        private bool _visible = true;
        private int _width = 100;
        internal DataGridViewColumn ViewColumn;
        internal GridEX Grid;

        public GridEXColumn(string key) { Key = key; _caption = key; ValueList = new GridEXValueListItemCollection(); }

        public string Key { get; private set; }
        public EditType EditType { get; set; }
        public ColumnType ColumnType { get; set; }
        public ButtonStyle ButtonStyle { get; set; }
        public CellButtonDisplayMode ButtonDisplayMode { get; set; }
        public bool HasValueList { get; set; }
        /// <summary>Property of the bound items shown in the column.</summary>
        public string DataMember { get; set; }
        public GridEXValueListItemCollection ValueList { get; private set; }

        public string Caption
        {
            get { return _caption; }
            set { _caption = value; if (ViewColumn != null) ViewColumn.HeaderText = value; }
        }

        public bool Visible
        {
            get { return _visible; }
            set { _visible = value; if (ViewColumn != null) ViewColumn.Visible = value; }
        }

        public int Width
        {
            get { return ViewColumn != null ? ViewColumn.Width : _width; }
            set { _width = value; if (ViewColumn != null && value > 0) ViewColumn.Width = value; }
        }

        public int Position
        {
            get { return ViewColumn != null ? ViewColumn.DisplayIndex : -1; }
        }

        public void AutoSize()
        {
            if (ViewColumn != null)
                Width = ViewColumn.GetPreferredWidth(DataGridViewAutoSizeColumnMode.AllCells, true);
        }
    }

    public class GridEXColumnCollection : IEnumerable
    {
        private readonly GridEX _grid;
        private readonly List<GridEXColumn> _columns = new List<GridEXColumn>();

        internal GridEXColumnCollection(GridEX grid) { _grid = grid; }

        public int Count { get { return _columns.Count; } }

        public GridEXColumn this[string key]
        {
            get { return _columns.Find(c => c.Key == key); }
        }

        public GridEXColumn this[int index]
        {
            get { return _columns[index]; }
        }

        public GridEXColumn Add(GridEXColumn column)
        {
            DataGridViewColumn vc = column.ColumnType == ColumnType.CheckBox ? (DataGridViewColumn)new DataGridViewCheckBoxColumn() : new DataGridViewTextBoxColumn();
            vc.Name = column.Key;
            vc.DataPropertyName = column.DataMember;
            vc.HeaderText = column.Caption;
            vc.Visible = column.Visible;
            vc.SortMode = DataGridViewColumnSortMode.NotSortable;
            vc.ReadOnly = column.EditType == EditType.NoEdit;
            if (column.ColumnType != ColumnType.CheckBox)
                vc.ValueType = typeof(object);
            column.ViewColumn = vc;
            column.Grid = _grid;
            _grid.View.Columns.Add(vc);
            _columns.Add(column);
            return column;
        }

        public void Clear()
        {
            _grid.View.Rows.Clear();
            _grid.View.Columns.Clear();
            _columns.ForEach(c => { c.ViewColumn = null; c.Grid = null; });
            _columns.Clear();
        }

        internal GridEXColumn FromViewColumn(DataGridViewColumn vc)
        {
            return _columns.Find(c => c.ViewColumn == vc);
        }

        public IEnumerator GetEnumerator() { return _columns.GetEnumerator(); }
    }

    public class GridEXTable
    {
        internal GridEXTable(GridEX grid) { Columns = new GridEXColumnCollection(grid); }
        public GridEXColumnCollection Columns { get; private set; }
    }

    public class GridEXRow
    {
        internal readonly GridEX Grid;
        internal readonly DataGridViewRow ViewRow;

        internal GridEXRow(GridEX grid, DataGridViewRow viewRow) { Grid = grid; ViewRow = viewRow; Cells = new GridEXCellCollection(this); }

        /// <summary>
        /// Every row reports Record, and GridEXSelectedItem does the same. The real GridEX also
        /// reports GroupHeader and NewRecord rows, which this DataGridView never produces.
        /// </summary>
        public RowType RowType { get { return RowType.Record; } }
        public int Position { get { return ViewRow.Index; } }
        public int RowIndex { get { return ViewRow.Index; } }
        public GridEXCellCollection Cells { get; private set; }

        /// <summary>
        /// BeginEdit does nothing and EndEdit only repaints the row. Cell values set through
        /// GridEXCell go straight into the DataGridView, whereas the real GridEX holds row edits
        /// until EndEdit.
        /// </summary>
        public void BeginEdit() { }
        public void EndEdit() { Grid.View.InvalidateRow(ViewRow.Index); }

        public override bool Equals(object obj)
        {
            GridEXRow other = obj as GridEXRow;
            return other != null && other.ViewRow == ViewRow;
        }

        public override int GetHashCode() { return ViewRow.GetHashCode(); }
    }

    public class GridEXCellCollection
    {
        private readonly GridEXRow _row;
        internal GridEXCellCollection(GridEXRow row) { _row = row; }

        public GridEXCell this[string key]
        {
            get
            {
                GridEXColumn col = _row.Grid.RootTable.Columns[key];
                return col == null ? null : new GridEXCell(_row, col);
            }
        }

        public GridEXCell this[GridEXColumn column]
        {
            get { return new GridEXCell(_row, column); }
        }
    }

    public class GridEXCell
    {
        internal GridEXCell(GridEXRow row, GridEXColumn column) { Row = row; Column = column; }

        public GridEXRow Row { get; private set; }
        public GridEXColumn Column { get; private set; }

        private DataGridViewCell ViewCell { get { return Row.ViewRow.Cells[Column.ViewColumn.Index]; } }

        public object Value
        {
            get { return ViewCell.Value; }
            set { ViewCell.Value = value; }
        }

        public string Text
        {
            get { return ViewCell.FormattedValue as string; }
            set { ViewCell.Value = value; }
        }

        public GridEXFormatStyle FormatStyle
        {
            set
            {
                if (value == null)
                {
                    ViewCell.Style = null;
                    return;
                }
                // Only BackColor and ForeColor reach the cell. FontBold and the gradient settings
                // are kept but ignored, while the real GridEX draws them.
                if (!value.BackColor.IsEmpty) ViewCell.Style.BackColor = value.BackColor;
                if (!value.ForeColor.IsEmpty) ViewCell.Style.ForeColor = value.ForeColor;
            }
        }
    }

    public class GridEXSelectedItem
    {
        private readonly GridEXRow _row;
        internal GridEXSelectedItem(GridEXRow row) { _row = row; }
        public RowType RowType { get { return RowType.Record; } }
        public int Position { get { return _row.Position; } }
        public GridEXRow GetRow() { return _row; }
    }

    public class GridEXSelectedItemCollection : IEnumerable
    {
        private readonly GridEX _grid;
        internal GridEXSelectedItemCollection(GridEX grid) { _grid = grid; }

        private List<GridEXSelectedItem> Items
        {
            get
            {
                List<GridEXSelectedItem> items = new List<GridEXSelectedItem>();
                foreach (DataGridViewRow r in _grid.View.Rows)
                {
                    if (r.Selected)
                        items.Add(new GridEXSelectedItem(new GridEXRow(_grid, r)));
                }
                return items;
            }
        }

        public int Count { get { return Items.Count; } }

        /// <summary>The item at index, or null when there is none.</summary>
        public GridEXSelectedItem this[int index]
        {
            get
            {
                List<GridEXSelectedItem> items = Items;
                return index < items.Count ? items[index] : null;
            }
        }

        public void Add(int position)
        {
            if (position >= 0 && position < _grid.View.Rows.Count)
                _grid.View.Rows[position].Selected = true;
        }

        public void Clear() { _grid.View.ClearSelection(); }

        public IEnumerator GetEnumerator() { return Items.GetEnumerator(); }
    }

    public class GridEXEditTextBox
    {
        private readonly GridEX _grid;
        internal GridEXEditTextBox(GridEX grid) { _grid = grid; }

        private TextBox Box { get { return _grid.View.EditingControl as TextBox; } }

        public string Text
        {
            get { return Box != null ? Box.Text : string.Empty; }
            set { if (Box != null) Box.Text = value; }
        }

        public int SelectionStart
        {
            get { return Box != null ? Box.SelectionStart : 0; }
            set { if (Box != null) Box.SelectionStart = value; }
        }
    }

    /// <summary>The grid: a DataGridView, unbound or bound to DataSource.</summary>
    public class GridEX : UserControl, ISupportInitialize
    {
        internal readonly DataGridView View;

        public event ColumnActionEventHandler CellEdited;
        public event ColumnActionEventHandler CellUpdated;
        public event ColumnActionEventHandler ColumnHeaderClick;
        public event ColumnActionEventHandler ColumnButtonClick;
        public event SizingColumnEventHandler SizingColumn;
        public event RowLoadEventHandler FormattingRow;
        public event EditingCellEventHandler EditingCell;
        public event UpdatingCellEventHandler UpdatingCell;
        public event EventHandler CurrentCellChanged;
        public event EventHandler SelectionChanged;

        public GridEX()
        {
            View = new DataGridView();
            View.Dock = DockStyle.Fill;
            View.AllowUserToAddRows = false;
            View.AllowUserToDeleteRows = false;
            View.RowHeadersVisible = false;
            View.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            View.MultiSelect = true;
            Controls.Add(View);
            RootTable = new GridEXTable(this);
            SelectedItems = new GridEXSelectedItemCollection(this);
            EditTextBox = new GridEXEditTextBox(this);
            RowFormatStyle = new GridEXFormatStyle();
            AlternatingRowFormatStyle = new GridEXFormatStyle();
            FocusCellFormatStyle = new GridEXFormatStyle();
            SelectedFormatStyle = new GridEXFormatStyle();
            SelectedInactiveFormatStyle = new GridEXFormatStyle();
            TableHeaderFormatStyle = new GridEXFormatStyle();
            ControlStyle = new GridEXControlStyle();
            VisualStyleAreas = new GridEXVisualStyleAreas();

            View.CellBeginEdit += View_CellBeginEdit;
            View.CellValidating += View_CellValidating;
            View.CellEndEdit += View_CellEndEdit;
            View.ColumnHeaderMouseClick += (s, e) => Raise(ColumnHeaderClick, e.ColumnIndex);
            View.ColumnWidthChanged += View_ColumnWidthChanged;
            View.CurrentCellChanged += (s, e) => { if (CurrentCellChanged != null) CurrentCellChanged(this, e); };
            View.SelectionChanged += (s, e) => { if (SelectionChanged != null) SelectionChanged(this, e); };
            View.CellDoubleClick += (s, e) => OnDoubleClick(e);
            View.RowPrePaint += (s, e) => { if (FormattingRow != null && e.RowIndex >= 0) FormattingRow(this, new RowLoadEventArgs(new GridEXRow(this, View.Rows[e.RowIndex]))); };
        }

        private void Raise(ColumnActionEventHandler handler, int columnIndex)
        {
            if (handler == null || columnIndex < 0)
                return;
            handler(this, new ColumnActionEventArgs(RootTable.Columns.FromViewColumn(View.Columns[columnIndex])));
        }

        private object _valueBeforeEdit;

        private void View_CellBeginEdit(object sender, DataGridViewCellCancelEventArgs e)
        {
            _valueBeforeEdit = View.Rows[e.RowIndex].Cells[e.ColumnIndex].Value;
            if (EditMode != EditMode.EditOn)
            {
                e.Cancel = true;
                return;
            }
            if (EditingCell != null)
            {
                EditingCellEventArgs args = new EditingCellEventArgs(RootTable.Columns.FromViewColumn(View.Columns[e.ColumnIndex]), _valueBeforeEdit);
                EditingCell(this, args);
                e.Cancel = args.Cancel;
            }
        }

        private void View_CellValidating(object sender, DataGridViewCellValidatingEventArgs e)
        {
            if (!View.IsCurrentCellInEditMode || UpdatingCell == null)
                return;
            UpdatingCellEventArgs args = new UpdatingCellEventArgs(RootTable.Columns.FromViewColumn(View.Columns[e.ColumnIndex]), _valueBeforeEdit, e.FormattedValue);
            UpdatingCell(this, args);
            if (args.Cancel)
            {
                View.CancelEdit();
                View.EndEdit();
            }
        }

        private void View_CellEndEdit(object sender, DataGridViewCellEventArgs e)
        {
            Raise(CellUpdated, e.ColumnIndex);
            Raise(CellEdited, e.ColumnIndex);
        }

        private bool _sizing;

        private void View_ColumnWidthChanged(object sender, DataGridViewColumnEventArgs e)
        {
            if (_sizing || SizingColumn == null)
                return;
            _sizing = true;
            SizingColumn(this, new SizingColumnEventArgs(RootTable.Columns.FromViewColumn(e.Column), e.Column.Width));
            _sizing = false;
        }

        public BoundMode BoundMode { get; set; }
        public EditMode EditMode { get; set; }
        public GridEXTable RootTable { get; private set; }
        public GridEXSelectedItemCollection SelectedItems { get; private set; }
        public GridEXEditTextBox EditTextBox { get; private set; }
        public ImageList ImageList { get; set; }

        private GridEXFormatStyle _rowFormatStyle;
        public GridEXFormatStyle RowFormatStyle
        {
            get { return _rowFormatStyle; }
            set { _rowFormatStyle = value; }
        }

        public GridEXFormatStyle AlternatingRowFormatStyle { get; private set; }
        public GridEXFormatStyle FocusCellFormatStyle { get; private set; }
        public GridEXFormatStyle SelectedFormatStyle { get; private set; }
        public GridEXFormatStyle SelectedInactiveFormatStyle { get; private set; }
        public GridEXFormatStyle TableHeaderFormatStyle { get; private set; }
        public GridEXControlStyle ControlStyle { get; private set; }
        public GridEXVisualStyleAreas VisualStyleAreas { get; private set; }
        public bool AllowColumnDrag { get; set; }
        public bool AutomaticSort { get; set; }
        public CellToolTip CellToolTip { get; set; }
        public bool ColumnAutoResize { get; set; }
        public FocusStyle FocusStyle { get; set; }
        public Color GridLineColor { get; set; }
        public GridLineStyle GridLineStyle { get; set; }
        public bool GroupByBoxVisible { get; set; }
        public HideSelection HideSelection { get; set; }
        public Office2007ColorScheme Office2007ColorScheme { get; set; }
        public ThemedArea ThemedAreas { get; set; }
        public Color TreeLineColor { get; set; }
        public UpdateMode UpdateMode { get; set; }
        public VisualStyle VisualStyle { get; set; }

        /// <summary>The list shown: its items' properties fill the columns by DataMember, edits go back to them.</summary>
        public object DataSource
        {
            get { return View.DataSource; }
            set
            {
                View.AutoGenerateColumns = false;
                View.DataSource = value;
            }
        }

        private GridEXLayout _designTimeLayout;

        /// <summary>The layout the grid is made with: its columns are added to the root table.</summary>
        public GridEXLayout DesignTimeLayout
        {
            get { return _designTimeLayout; }
            set
            {
                _designTimeLayout = value;
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(value.LayoutString);
                if (string.Equals(doc.DocumentElement.SelectSingleNode("AllowEdit")?.InnerText, "True", StringComparison.OrdinalIgnoreCase))
                    EditMode = EditMode.EditOn;
                foreach (XmlElement c in doc.DocumentElement.SelectNodes("RootTable/Columns/*"))
                {
                    GridEXColumn column = new GridEXColumn(c.SelectSingleNode("Key").InnerText);
                    XmlNode n = c.SelectSingleNode("Caption");
                    if (n != null) column.Caption = n.InnerText;
                    n = c.SelectSingleNode("DataMember");
                    if (n != null) column.DataMember = n.InnerText;
                    n = c.SelectSingleNode("ColumnType");
                    if (n != null) column.ColumnType = (ColumnType)Enum.Parse(typeof(ColumnType), n.InnerText);
                    n = c.SelectSingleNode("EditType");
                    if (n != null) column.EditType = (EditType)Enum.Parse(typeof(EditType), n.InnerText);
                    RootTable.Columns.Add(column);
                }
            }
        }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
        }

        public int RowCount { get { return View.Rows.Count; } }

        public GridEXColumn CurrentColumn
        {
            get { return View.CurrentCell == null ? null : RootTable.Columns.FromViewColumn(View.Columns[View.CurrentCell.ColumnIndex]); }
        }

        /// <summary>Position of the current row.</summary>
        public int Row
        {
            get { return View.CurrentCell == null ? -1 : View.CurrentCell.RowIndex; }
            set { MoveCurrent(value, Col); }
        }

        /// <summary>Position of the current column.</summary>
        public int Col
        {
            get { return View.CurrentCell == null ? -1 : View.CurrentCell.ColumnIndex; }
            set { MoveCurrent(Row, value); }
        }

        private void MoveCurrent(int row, int col)
        {
            if (row < 0 || row >= View.Rows.Count)
                return;
            if (col < 0 || col >= View.Columns.Count || !View.Columns[col].Visible)
                col = FirstVisibleColumn();
            if (col < 0)
                return;
            View.CurrentCell = View.Rows[row].Cells[col];
        }

        private int FirstVisibleColumn()
        {
            foreach (DataGridViewColumn c in View.Columns)
                if (c.Visible) return c.Index;
            return -1;
        }

        public GridEXRow GetRow()
        {
            return View.CurrentRow == null ? null : new GridEXRow(this, View.CurrentRow);
        }

        public GridEXRow[] GetRows()
        {
            List<GridEXRow> rows = new List<GridEXRow>();
            foreach (DataGridViewRow r in View.Rows)
                rows.Add(new GridEXRow(this, r));
            return rows.ToArray();
        }

        /// <summary>
        /// Returns the same rows as GetRows. In the real GridEX, GetDataRows leaves out group
        /// header rows, which this stub never has.
        /// </summary>
        public GridEXRow[] GetDataRows()
        {
            return GetRows();
        }

        public GridEXRow AddItem()
        {
            int index = View.Rows.Add();
            return new GridEXRow(this, View.Rows[index]);
        }

        public void ClearItems()
        {
            View.Rows.Clear();
        }
    }
}
