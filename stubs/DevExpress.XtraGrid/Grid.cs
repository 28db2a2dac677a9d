// Stand-in for DevExpress XtraGrid (DevExpress library): GridControl shows a GridView, which is backed by a Windows Forms DataGridView
// bound to the data source; row handles are the grid's row indexes, in the order shown.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Data;
using DevExpress.Utils;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Grid;

namespace DevExpress.XtraGrid
{
    /// <summary>
    /// Both settings are only stored and never read here, while in XtraGrid they choose the skin
    /// that paints the control.
    /// </summary>
    public class LookAndFeel
    {
        public string SkinName { get; set; }
        public bool UseDefaultLookAndFeel { get; set; }
    }

    /// <summary>The grid control: hosts the main view's DataGridView and holds the data source. The detail levels (one a relation
    /// of the main rows) show below it, one tab each, the child rows of the focused master row while that row is expanded.</summary>
    public class GridControl : Control, ISupportInitialize
    {
        public const int InvalidRowHandle = int.MinValue;
        private object _dataSource;
        private BaseView _mainView, _focusedView;
        internal readonly DataGridView Grid;
        /// <summary>
        /// XtraGrid draws detail views inline beneath the expanded master row, not in a separate
        /// tab strip like this one.
        /// </summary>
        private readonly TabControl _details = new TabControl { Dock = DockStyle.Bottom, Visible = false };
        private readonly Dictionary<string, GridView> _levels = new Dictionary<string, GridView>();

        public GridControl()
        {
            Grid = NewGrid();
            Controls.Add(Grid);
            Controls.Add(_details);
        }

        internal static DataGridView NewGrid() => new ViewGrid
        {
            Dock = DockStyle.Fill, AutoGenerateColumns = false, AllowUserToAddRows = false, AllowUserToDeleteRows = false,
            ReadOnly = true, RowHeadersWidth = 24, SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            EnableHeadersVisualStyles = false, BorderStyle = BorderStyle.None
        };

        public LookAndFeel LookAndFeel { get; } = new LookAndFeel();
        public List<BaseView> ViewCollection { get; } = new List<BaseView>();
        /// <summary>
        /// DataMember is stored but never read, so the main view binds to the whole DataSource. The
        /// real GridControl uses it to pick one table or list inside the source, such as a table of
        /// a DataSet.
        /// </summary>
        public string DataMember { get; set; } = "";

        public BaseView MainView
        {
            get => _mainView;
            set
            {
                _mainView = value;
                if (value != null) { if (!ViewCollection.Contains(value)) ViewCollection.Add(value); if (value.GridControl != this) value.GridControl = this; }
            }
        }

        /// <summary>The view of the level whose grid has the focus last: the main view, or a detail level's.</summary>
        public BaseView FocusedView => _focusedView ?? _mainView;
        internal void FocusView(BaseView view) { _focusedView = view; }

        public object DataSource
        {
            get => _dataSource;
            set
            {
                _dataSource = value;
                foreach (var v in _levels.Values) ViewCollection.Remove(v);
                _levels.Clear();
                _details.TabPages.Clear();
                _focusedView = null;
                (_mainView as GridView)?.Bind(value);
            }
        }

        /// <summary>Shows the detail levels of the focused master row while it is expanded, else hides them.</summary>
        internal void ShowDetails()
        {
            var main = _mainView as GridView;
            int row = main?.FocusedRowHandle ?? -1;
            var master = row >= 0 && main.GetMasterRowExpanded(row) ? main.Grid.Rows[row].DataBoundItem as DataRowView : null;
            _details.Visible = master != null;
            if (master == null) { _focusedView = null; return; }
            _details.Height = Math.Max(90, Height / 3);
            foreach (DataRelation relation in master.Row.Table.ChildRelations)
            {
                if (!_levels.TryGetValue(relation.RelationName, out var level))
                {
                    _levels[relation.RelationName] = level = new GridView(this, relation.RelationName);
                    ViewCollection.Add(level);
                    var page = new TabPage(relation.RelationName);
                    page.Controls.Add(level.Grid);
                    _details.TabPages.Add(page);
                }
                level.BindLevel(master.CreateChildView(relation), main);
            }
        }

        /// <summary>
        /// Both are empty here. The real control holds back its initialization until EndInit.
        /// </summary>
        public void BeginInit() { }
        public void EndInit() { }
    }

    /// <summary>The DataGridView under a view. Besides a click and Shift+click, a drag of the mouse and Shift with the arrow keys
    /// select the cells (or rows) from the anchor, the cell where the selection began, to the one reached, with one SelectionChanged.</summary>
    internal class ViewGrid : DataGridView
    {
        private Point _anchor = new Point(-1, -1);
        private bool _extending, _dragging, _quiet;

        protected override void OnCurrentCellChanged(EventArgs e)
        {
            if (!_extending) _anchor = CurrentCellAddress;
            base.OnCurrentCellChanged(e);
        }

        protected override void OnSelectionChanged(EventArgs e) { if (!_quiet) base.OnSelectionChanged(e); }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            _dragging = e.Button == MouseButtons.Left && HitTest(e.X, e.Y).Type == DataGridViewHitTestType.Cell;
            _extending = (ModifierKeys & Keys.Shift) != 0;
            try { base.OnMouseDown(e); } finally { _extending = false; }
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            var hit = HitTest(e.X, e.Y);
            if (_dragging && MultiSelect && e.Button == MouseButtons.Left && hit.Type == DataGridViewHitTestType.Cell) SelectTo(hit.ColumnIndex, hit.RowIndex);
        }

        protected override void OnMouseUp(MouseEventArgs e) { _dragging = false; base.OnMouseUp(e); }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            bool extend = MultiSelect && e.Shift && (e.KeyCode == Keys.Up || e.KeyCode == Keys.Down || e.KeyCode == Keys.Left || e.KeyCode == Keys.Right);
            _extending = _quiet = extend;
            try { base.OnKeyDown(e); } finally { _extending = _quiet = false; }
            if (extend) SelectTo(CurrentCellAddress.X, CurrentCellAddress.Y);
        }

        private void SelectTo(int column, int row)
        {
            if (_anchor.X < 0 || _anchor.Y < 0 || column < 0 || row < 0) return;
            int c1 = Math.Min(Columns[_anchor.X].DisplayIndex, Columns[column].DisplayIndex), c2 = Math.Max(Columns[_anchor.X].DisplayIndex, Columns[column].DisplayIndex);
            _quiet = true;
            try
            {
                ClearSelection();
                for (int r = Math.Min(_anchor.Y, row); r <= Math.Max(_anchor.Y, row); r++)
                {
                    if (SelectionMode == DataGridViewSelectionMode.FullRowSelect) { Rows[r].Selected = true; continue; }
                    foreach (DataGridViewColumn c in Columns)
                        if (c.Visible && c.DisplayIndex >= c1 && c.DisplayIndex <= c2) Rows[r].Cells[c.Index].Selected = true;
                }
            }
            finally { _quiet = false; }
            OnSelectionChanged(EventArgs.Empty);
        }
    }

    public class GridColumnSortInfo
    {
        public GridColumnSortInfo(GridColumn column, ColumnSortOrder sortOrder) { Column = column; SortOrder = sortOrder; }
        public GridColumn Column { get; }
        public ColumnSortOrder SortOrder { get; }
    }

    /// <summary>The view's sort; the grid sorts on one column, the first one given.</summary>
    public class GridColumnSortInfoCollection : IEnumerable<GridColumnSortInfo>
    {
        private readonly GridView _view;
        private readonly List<GridColumnSortInfo> _items = new List<GridColumnSortInfo>();
        internal GridColumnSortInfoCollection(GridView view) { _view = view; }
        public int Count => _items.Count;
        public GridColumnSortInfo this[int index] => _items[index];
        public void Clear() { _items.Clear(); }
        /// <summary>
        /// Entries after the first are dropped, as are any the grid cannot sort on. The real
        /// collection keeps every entry and sorts on each in turn.
        /// </summary>
        public void ClearAndAddRange(GridColumnSortInfo[] infos)
        {
            _items.Clear();
            foreach (var i in infos)
                if (i?.Column != null && i.SortOrder != ColumnSortOrder.None && _items.Count == 0 && _view.ApplySort(i.Column, i.SortOrder)) _items.Add(i);
        }
        public IEnumerator<GridColumnSortInfo> GetEnumerator() => _items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}

namespace DevExpress.XtraGrid.Columns
{
    /// <summary>A column of a view, on a DataGridView column bound to the field of the same name.</summary>
    public class GridColumn
    {
        internal readonly DataGridViewColumn Column;
        internal GridView View;

        public GridColumn()
        {
            Column = new DataGridViewTextBoxColumn { SortMode = DataGridViewColumnSortMode.Automatic, MinimumWidth = 2 };
            Column.Tag = this;
        }

        public string FieldName { get => Column.DataPropertyName; set { Column.DataPropertyName = value; Column.Name = value; } }
        public string Caption { get => Column.HeaderText; set => Column.HeaderText = value; }
        public bool Visible { get => Column.Visible; set => Column.Visible = value; }
        public int Width { get => Column.Width; set => Column.Width = Math.Max(Column.MinimumWidth, value); }

        /// <summary>The place among the shown columns, -1 when hidden.</summary>
        public int VisibleIndex
        {
            get
            {
                if (!Column.Visible) return -1;
                return View?.Columns.Count(c => c.Column.Visible && c.Column.DisplayIndex < Column.DisplayIndex) ?? Column.DisplayIndex;
            }
            set
            {
                if (value < 0) { Column.Visible = false; return; }
                Column.Visible = true;
                if (View == null || Column.DataGridView == null) return;
                var order = View.Columns.Where(c => c != this && c.Column.Visible).OrderBy(c => c.Column.DisplayIndex).ToList();
                order.Insert(Math.Min(value, order.Count), this);
                order.AddRange(View.Columns.Where(c => !c.Column.Visible).OrderBy(c => c.Column.DisplayIndex));
                // Each column goes to the end in turn: Mono sorts the columns on each change and leaves two with one index in any order.
                foreach (var c in order) c.Column.DisplayIndex = order.Count - 1;
            }
        }

        /// <summary>
        /// Read-only here and derived from the DataGridView's sorted column. In XtraGrid, setting a
        /// column's SortOrder sorts the view.
        /// </summary>
        public ColumnSortOrder SortOrder
        {
            get
            {
                var g = Column.DataGridView;
                if (g == null || g.SortedColumn != Column) return ColumnSortOrder.None;
                return g.SortOrder == System.Windows.Forms.SortOrder.Descending ? ColumnSortOrder.Descending : ColumnSortOrder.Ascending;
            }
        }

        /// <summary>The type of the bound field.</summary>
        public Type ColumnType
        {
            get
            {
                var props = View?.ItemProperties();
                return props?.Find(FieldName, true)?.PropertyType ?? typeof(object);
            }
        }

        public FormatInfo DisplayFormat { get; } = new FormatInfo();
        public AppearanceObject AppearanceCell { get; } = new AppearanceObject();
        public AppearanceObject AppearanceHeader { get; } = new AppearanceObject();
    }

    public class GridColumnCollection : IEnumerable<GridColumn>
    {
        private readonly GridView _view;
        private readonly List<GridColumn> _items = new List<GridColumn>();
        internal GridColumnCollection(GridView view) { _view = view; }
        public int Count => _items.Count;
        public GridColumn this[int index] => _items[index];
        /// <summary>The column bound to that field, or Nothing.</summary>
        public GridColumn this[string fieldName] => _items.FirstOrDefault(c => string.Equals(c.FieldName, fieldName, StringComparison.OrdinalIgnoreCase));
        public GridColumn ColumnByFieldName(string fieldName) => this[fieldName];
        public GridColumn AddField(string fieldName)
        {
            var c = new GridColumn { FieldName = fieldName, Caption = fieldName };
            Add(c);
            return c;
        }
        public void Add(GridColumn column)
        {
            column.View = _view;
            _items.Add(column);
            _view.Grid?.Columns.Add(column.Column);
        }
        public void Clear()
        {
            _items.Clear();
            _view.Grid?.Columns.Clear();
        }
        public IEnumerator<GridColumn> GetEnumerator() => _items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
