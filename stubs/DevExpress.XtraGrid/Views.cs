// Stand-in for DevExpress XtraGrid views (DevExpress library): BaseView, ColumnView and GridView over the grid control's DataGridView,
// with columns, sorting, selection, focused row, master rows and detail levels, hit info, appearance and the row-style and custom-draw events.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Data;
using DevExpress.Utils;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Grid.ViewInfo;

namespace DevExpress.XtraGrid.Views.Base
{
    public abstract class BaseView : Component
    {
        private GridControl _grid;
        public string Name { get; set; }
        public GridControl GridControl
        {
            get => _grid;
            set { if (_grid == value) return; _grid = value; OnGridControlChanged(); if (value != null && value.MainView == null) value.MainView = this; }
        }
        protected virtual void OnGridControlChanged() { }
    }

    public abstract class ColumnView : BaseView
    {
        public abstract int FocusedRowHandle { get; set; }
        public abstract int RowCount { get; }
        public abstract object DataSource { get; }
        public abstract DataRow GetDataRow(int rowHandle);
        public abstract object GetRowCellValue(int rowHandle, GridColumn column);
    }

    /// <summary>A selected cell.</summary>
    public class GridCell
    {
        public GridCell(int rowHandle, GridColumn column) { RowHandle = rowHandle; Column = column; }
        public int RowHandle { get; }
        public GridColumn Column { get; }
    }

    public class CustomDrawEventArgs : EventArgs
    {
        public bool Handled { get; set; }
        public AppearanceObject Appearance { get; } = new AppearanceObject();
        public Graphics Graphics { get; internal set; }
        public Rectangle Bounds { get; internal set; }
    }

    public class RowCellCustomDrawEventArgs : CustomDrawEventArgs
    {
        public RowCellCustomDrawEventArgs(int rowHandle, GridColumn column, object cellValue) { RowHandle = rowHandle; Column = column; CellValue = cellValue; }
        public int RowHandle { get; }
        public GridColumn Column { get; }
        public object CellValue { get; }
    }
}

namespace DevExpress.XtraGrid.Views.Grid.ViewInfo
{
    public class GridHitInfo
    {
        public bool InRow { get; internal set; }
        public bool InRowCell { get; internal set; }
        public bool InColumn { get; internal set; }
        public int RowHandle { get; internal set; } = GridControl.InvalidRowHandle;
        public GridColumn Column { get; internal set; }
    }
}

namespace DevExpress.XtraGrid.Views.Grid
{
    using DevExpress.XtraGrid.Views.Base;

    public enum GridMultiSelectMode { RowSelect, CellSelect }

    public class RowStyleEventArgs : EventArgs
    {
        public RowStyleEventArgs(int rowHandle) { RowHandle = rowHandle; }
        public int RowHandle { get; }
        public AppearanceObject Appearance { get; } = new AppearanceObject();
    }

    public delegate void RowStyleEventHandler(object sender, RowStyleEventArgs e);
    public delegate void RowCellCustomDrawEventHandler(object sender, RowCellCustomDrawEventArgs e);
    public delegate void SelectionChangedEventHandler(object sender, SelectionChangedEventArgs e);
    public delegate void MasterRowCanExpandEventHandler(object sender, MasterRowCanExpandEventArgs e);

    /// <summary>A master row about to show the child rows of one of its relations.</summary>
    public class MasterRowCanExpandEventArgs : EventArgs
    {
        /// <summary>
        /// These args lack the Allow flag of the real MasterRowCanExpandEventArgs, so a
        /// MasterRowExpanding handler here cannot stop the row from expanding.
        /// </summary>
        public MasterRowCanExpandEventArgs(int rowHandle, int relationIndex) { RowHandle = rowHandle; RelationIndex = relationIndex; }
        public int RowHandle { get; }
        public int RelationIndex { get; }
    }

    public class GridOptionsBehavior
    {
        internal Action Changed;
        private bool _editable = true, _readOnly;
        public bool Editable { get => _editable; set { _editable = value; Changed?.Invoke(); } }
        public bool ReadOnly { get => _readOnly; set { _readOnly = value; Changed?.Invoke(); } }
    }

    public class GridOptionsSelection
    {
        internal Action Changed;
        private bool _multi;
        private GridMultiSelectMode _mode;
        public bool MultiSelect { get => _multi; set { _multi = value; Changed?.Invoke(); } }
        public GridMultiSelectMode MultiSelectMode { get => _mode; set { _mode = value; Changed?.Invoke(); } }
    }

    public class GridOptionsView
    {
        internal Action Changed;
        private bool _autoWidth = true;
        /// <summary>
        /// EnableAppearanceEvenRow and EnableAppearanceOddRow are never read. ApplyOptions uses the
        /// OddRow and EvenRow appearances whenever their colours are set, while XtraGrid uses them
        /// only when these flags are true.
        /// </summary>
        public bool EnableAppearanceEvenRow { get; set; }
        public bool EnableAppearanceOddRow { get; set; }
        /// <summary>
        /// Never read here. The real view renders HTML tags in column captions when this is true.
        /// </summary>
        public bool AllowHtmlDrawHeaders { get; set; }
        public bool ColumnAutoWidth { get => _autoWidth; set { _autoWidth = value; Changed?.Invoke(); } }
    }

    public class GridViewAppearances
    {
        public AppearanceObject Row { get; } = new AppearanceObject();
        public AppearanceObject Empty { get; } = new AppearanceObject();
        public AppearanceObject OddRow { get; } = new AppearanceObject();
        public AppearanceObject EvenRow { get; } = new AppearanceObject();
        public AppearanceObject HorzLine { get; } = new AppearanceObject();
        public AppearanceObject HeaderPanel { get; } = new AppearanceObject();
        public AppearanceObject FocusedRow { get; } = new AppearanceObject();
    }

    /// <summary>The table view. Its mouse and key events are those of the grid underneath, in the grid control's coordinates.
    /// The rows of a data source with relations are master rows: a click on the row header expands or collapses one.</summary>
    public class GridView : ColumnView, ISupportInitialize
    {
        private readonly HashSet<int> _expanded = new HashSet<int>();
        private int _updates;
        private readonly DataGridView _levelGrid;
        private object _levelSource;

        public GridView()
        {
            Columns = new GridColumnCollection(this);
            SortInfo = new GridColumnSortInfoCollection(this);
            OptionsBehavior.Changed = OptionsSelection.Changed = OptionsView.Changed = ApplyOptions;
        }
        public GridView(GridControl grid) : this() { GridControl = grid; }

        /// <summary>The view of a detail level, on a grid of its own.</summary>
        internal GridView(GridControl grid, string levelName) : this() { Name = levelName; _levelGrid = GridControl.NewGrid(); GridControl = grid; }

        internal DataGridView Grid => _levelGrid ?? GridControl?.Grid;
        public GridColumnCollection Columns { get; }
        public GridColumnSortInfoCollection SortInfo { get; }
        public GridOptionsBehavior OptionsBehavior { get; } = new GridOptionsBehavior();
        public GridOptionsSelection OptionsSelection { get; } = new GridOptionsSelection();
        public GridOptionsView OptionsView { get; } = new GridOptionsView();
        public GridViewAppearances Appearance { get; } = new GridViewAppearances();

        public event RowStyleEventHandler RowStyle;
        public event RowCellCustomDrawEventHandler CustomDrawCell;
        public event SelectionChangedEventHandler SelectionChanged;
        public event MasterRowCanExpandEventHandler MasterRowExpanding;
        public event EventHandler FocusedRowChanged;
        public event KeyEventHandler KeyDown;
        public event KeyEventHandler KeyUp;
        public event MouseEventHandler MouseDown;
        public event MouseEventHandler MouseUp;
        public event EventHandler Click;
        public event EventHandler DoubleClick;

        protected override void OnGridControlChanged()
        {
            var g = Grid;
            if (g == null) return;
            g.Columns.Clear();
            foreach (var c in Columns) g.Columns.Add(c.Column);
            g.CellFormatting += Grid_CellFormatting;
            g.CellPainting += Grid_CellPainting;
            g.SelectionChanged += (s, e) => SelectionChanged?.Invoke(this, new SelectionChangedEventArgs());
            g.CurrentCellChanged += (s, e) => { FocusedRowChanged?.Invoke(this, EventArgs.Empty); if (_levelGrid == null) GridControl?.ShowDetails(); };
            g.Enter += (s, e) => GridControl?.FocusView(this);
            g.MouseDown += Grid_ToggleMasterRow;
            g.RowPostPaint += Grid_DrawExpander;
            g.KeyDown += (s, e) => KeyDown?.Invoke(this, e);
            g.KeyUp += (s, e) => KeyUp?.Invoke(this, e);
            g.MouseDown += (s, e) => MouseDown?.Invoke(this, e);
            g.MouseUp += (s, e) => MouseUp?.Invoke(this, e);
            g.Click += (s, e) => Click?.Invoke(this, e);
            g.DoubleClick += (s, e) => DoubleClick?.Invoke(this, e);
            ApplyOptions();
            if (DataSource != null) Bind(DataSource);
        }

        /// <summary>Binds a detail level to the child rows of a master row. Its columns are made once, in the order of the master
        /// view's, with their captions, widths, formats and visibility; the fields the master view lacks are hidden.</summary>
        internal void BindLevel(object source, GridView master)
        {
            _levelSource = source;
            if (Columns.Count == 0)
            {
                OptionsBehavior.Editable = master.OptionsBehavior.Editable;
                OptionsBehavior.ReadOnly = master.OptionsBehavior.ReadOnly;
                OptionsView.ColumnAutoWidth = master.OptionsView.ColumnAutoWidth;
                var fields = ListBindingHelper.GetListItemProperties(source).Cast<PropertyDescriptor>()
                    .Where(p => !typeof(System.Collections.IList).IsAssignableFrom(p.PropertyType)).Select(p => p.Name);
                foreach (var name in fields.OrderBy(n => master.Columns[n]?.Column.DisplayIndex ?? int.MaxValue).ToList())
                {
                    var c = Columns.AddField(name);
                    var m = master.Columns[name];
                    c.Visible = m != null && m.Visible;
                    if (m == null) continue;
                    c.Caption = m.Caption;
                    c.Width = m.Width;
                    c.DisplayFormat.FormatString = m.DisplayFormat.FormatString;
                }
            }
            Bind(source);
            FocusedRowHandle = 0;
        }

        private int RelationCount => (DataSource as DataView)?.Table.ChildRelations.Count ?? 0;

        private void Grid_ToggleMasterRow(object sender, MouseEventArgs e)
        {
            var hit = Grid.HitTest(e.X, e.Y);
            if (e.Button != MouseButtons.Left || hit.Type != DataGridViewHitTestType.RowHeader || RelationCount == 0) return;
            FocusedRowHandle = hit.RowIndex;
            SetMasterRowExpanded(hit.RowIndex, !GetMasterRowExpanded(hit.RowIndex));
        }

        /// <summary>The expand button of a master row, in its row header: + collapsed, - expanded.</summary>
        private void Grid_DrawExpander(object sender, DataGridViewRowPostPaintEventArgs e)
        {
            if (RelationCount == 0 || !Grid.RowHeadersVisible) return;
            var box = new Rectangle(e.RowBounds.X + Grid.RowHeadersWidth - 13, e.RowBounds.Y + (e.RowBounds.Height - 9) / 2, 8, 8);
            e.Graphics.FillRectangle(SystemBrushes.Window, box);
            e.Graphics.DrawRectangle(SystemPens.ControlDarkDark, box);
            e.Graphics.DrawLine(SystemPens.ControlText, box.X + 2, box.Y + 4, box.Right - 2, box.Y + 4);
            if (!GetMasterRowExpanded(e.RowIndex)) e.Graphics.DrawLine(SystemPens.ControlText, box.X + 4, box.Y + 2, box.X + 4, box.Bottom - 2);
        }

        internal void Bind(object dataSource)
        {
            var g = Grid;
            if (g == null) return;
            _expanded.Clear();
            g.DataSource = null;
            if (dataSource != null && Columns.Count == 0) AddColumnsOf(dataSource);
            g.DataSource = dataSource;
            g.RowHeadersWidth = RelationCount > 0 ? 36 : 24;
        }

        internal PropertyDescriptorCollection ItemProperties()
        {
            var ds = DataSource;
            return ds == null ? null : ListBindingHelper.GetListItemProperties(ds);
        }

        private void AddColumnsOf(object dataSource)
        {
            foreach (PropertyDescriptor p in ListBindingHelper.GetListItemProperties(dataSource))
                if (!typeof(System.Collections.IList).IsAssignableFrom(p.PropertyType)) Columns.AddField(p.Name);
        }

        /// <summary>One column per field of the data source, all shown.</summary>
        public void PopulateColumns()
        {
            Columns.Clear();
            var ds = DataSource;
            if (ds == null) return;
            var g = Grid;
            g.DataSource = null;
            AddColumnsOf(ds);
            g.DataSource = ds;
        }

        public override object DataSource => _levelGrid != null ? _levelSource : GridControl?.DataSource;
        public override int RowCount => Grid?.RowCount ?? 0;

        public override int FocusedRowHandle
        {
            // Gives -1 when there is no current cell. The real view returns
            // GridControl.InvalidRowHandle there, and XtraGrid uses negative handles such as -1
            // for group rows.
            get => Grid?.CurrentCell?.RowIndex ?? -1;
            set
            {
                var g = Grid;
                if (g == null || value < 0 || value >= g.RowCount) return;
                var col = g.Columns.Cast<DataGridViewColumn>().Where(c => c.Visible).OrderBy(c => c.DisplayIndex).FirstOrDefault();
                if (col == null) return;
                g.CurrentCell = g.Rows[value].Cells[col.Index];
            }
        }

        public override DataRow GetDataRow(int rowHandle)
        {
            var g = Grid;
            if (g == null || rowHandle < 0 || rowHandle >= g.RowCount) return null;
            return (g.Rows[rowHandle].DataBoundItem as DataRowView)?.Row;
        }

        public override object GetRowCellValue(int rowHandle, GridColumn column)
        {
            var g = Grid;
            if (g == null || column == null || rowHandle < 0 || rowHandle >= g.RowCount) return null;
            var item = g.Rows[rowHandle].DataBoundItem;
            if (item is DataRowView drv) return drv.Row.Table.Columns.Contains(column.FieldName) ? drv[column.FieldName] : null;
            return item == null ? null : TypeDescriptor.GetProperties(item).Find(column.FieldName, true)?.GetValue(item);
        }

        public object GetRowCellValue(int rowHandle, string fieldName) => GetRowCellValue(rowHandle, Columns[fieldName]);

        public GridCell[] GetSelectedCells()
        {
            var g = Grid;
            if (g == null) return new GridCell[0];
            return g.SelectedCells.Cast<DataGridViewCell>().OrderBy(c => c.RowIndex).ThenBy(c => c.OwningColumn.DisplayIndex)
                    .Select(c => new GridCell(c.RowIndex, c.OwningColumn.Tag as GridColumn)).ToArray();
        }

        public int[] GetSelectedRows()
        {
            var g = Grid;
            if (g == null) return new int[0];
            return g.SelectedCells.Cast<DataGridViewCell>().Select(c => c.RowIndex)
                    .Concat(g.SelectedRows.Cast<DataGridViewRow>().Select(r => r.Index)).Distinct().OrderBy(i => i).ToArray();
        }

        public void MakeRowVisible(int rowHandle)
        {
            var g = Grid;
            if (g == null || rowHandle < 0 || rowHandle >= g.RowCount) return;
            if (!g.Rows[rowHandle].Displayed) g.FirstDisplayedScrollingRowIndex = rowHandle;
        }

        public bool GetMasterRowExpanded(int rowHandle) => _expanded.Contains(rowHandle);

        /// <summary>Expands a master row (MasterRowExpanding for each of its relations, then the detail levels show its child
        /// rows while it is focused) or collapses it.</summary>
        public void SetMasterRowExpanded(int rowHandle, bool expanded)
        {
            if (rowHandle < 0 || rowHandle >= RowCount || expanded == GetMasterRowExpanded(rowHandle)) return;
            if (expanded)
            {
                for (int r = 0; r < RelationCount; r++) MasterRowExpanding?.Invoke(this, new MasterRowCanExpandEventArgs(rowHandle, r));
                _expanded.Add(rowHandle);
            }
            else _expanded.Remove(rowHandle);
            Grid.InvalidateRow(rowHandle);
            if (_levelGrid == null) GridControl?.ShowDetails();
        }

        public GridHitInfo CalcHitInfo(Point pt)
        {
            var info = new GridHitInfo();
            var g = Grid;
            if (g == null) return info;
            var h = g.HitTest(pt.X, pt.Y);
            if (h.Type == DataGridViewHitTestType.Cell) { info.InRow = info.InRowCell = true; info.RowHandle = h.RowIndex; info.Column = g.Columns[h.ColumnIndex].Tag as GridColumn; }
            else if (h.Type == DataGridViewHitTestType.RowHeader) { info.InRow = true; info.RowHandle = h.RowIndex; }
            else if (h.Type == DataGridViewHitTestType.ColumnHeader) { info.InColumn = true; info.Column = g.Columns[h.ColumnIndex].Tag as GridColumn; }
            return info;
        }

        /// <summary>The columns the grid is sorted on (one at most).</summary>
        public IList<GridColumn> SortedColumns
        {
            get
            {
                var c = Grid?.SortedColumn?.Tag as GridColumn;
                return c == null || Grid.SortOrder == System.Windows.Forms.SortOrder.None ? new List<GridColumn>() : new List<GridColumn> { c };
            }
        }

        internal bool ApplySort(GridColumn column, ColumnSortOrder order)
        {
            var g = Grid;
            if (g == null || g.DataSource == null || column.Column.DataGridView != g || !column.Column.IsDataBound) return false;
            try { g.Sort(column.Column, order == ColumnSortOrder.Descending ? ListSortDirection.Descending : ListSortDirection.Ascending); return true; }
            catch (InvalidOperationException) { return false; }
        }

        /// <summary>
        /// Only ApplyOptions waits here for the last EndUpdate, and the grid keeps repainting in
        /// between. The real view stops updating itself until EndUpdate.
        /// </summary>
        public void BeginUpdate() { _updates++; }
        public void EndUpdate() { if (_updates > 0) _updates--; if (_updates == 0) { ApplyOptions(); Grid?.Invalidate(); } }
        public void BeginInit() { }
        public void EndInit() { ApplyOptions(); }

        /// <summary>Puts options and appearances on the grid underneath.</summary>
        private void ApplyOptions()
        {
            var g = Grid;
            if (g == null || _updates > 0) return;
            g.ReadOnly = OptionsBehavior.ReadOnly || !OptionsBehavior.Editable;
            g.MultiSelect = OptionsSelection.MultiSelect;
            g.SelectionMode = OptionsSelection.MultiSelectMode == GridMultiSelectMode.CellSelect ? DataGridViewSelectionMode.CellSelect : DataGridViewSelectionMode.FullRowSelect;
            g.AutoSizeColumnsMode = OptionsView.ColumnAutoWidth ? DataGridViewAutoSizeColumnsMode.Fill : DataGridViewAutoSizeColumnsMode.None;
            var a = Appearance;
            // Only the font of the Row appearance is applied, not its colours. In XtraGrid the Row
            // appearance also colours the rows.
            if (a.Row.Options.UseFont && a.Row.Font != null) g.DefaultCellStyle.Font = a.Row.Font;
            if (a.Empty.Options.UseBackColor && !a.Empty.BackColor.IsEmpty) g.BackgroundColor = a.Empty.BackColor;
            if (a.OddRow.Options.UseBackColor && !a.OddRow.BackColor.IsEmpty) g.RowsDefaultCellStyle.BackColor = a.OddRow.BackColor;
            if (a.OddRow.Options.UseForeColor && !a.OddRow.ForeColor.IsEmpty) g.RowsDefaultCellStyle.ForeColor = a.OddRow.ForeColor;
            if (a.EvenRow.Options.UseBackColor && !a.EvenRow.BackColor.IsEmpty) g.AlternatingRowsDefaultCellStyle.BackColor = a.EvenRow.BackColor;
            if (a.HorzLine.Options.UseBackColor && !a.HorzLine.BackColor.IsEmpty) g.GridColor = a.HorzLine.BackColor;
            var h = g.ColumnHeadersDefaultCellStyle;
            if (a.HeaderPanel.Options.UseBackColor && !a.HeaderPanel.BackColor.IsEmpty) h.BackColor = a.HeaderPanel.BackColor;
            if (a.HeaderPanel.Options.UseForeColor && !a.HeaderPanel.ForeColor.IsEmpty) h.ForeColor = a.HeaderPanel.ForeColor;
            if (a.HeaderPanel.Options.UseFont && a.HeaderPanel.Font != null) h.Font = a.HeaderPanel.Font;
            h.WrapMode = a.HeaderPanel.TextOptions.WordWrap == WordWrap.Wrap ? DataGridViewTriState.True : DataGridViewTriState.NotSet;
            if (a.FocusedRow.Options.UseBackColor && !a.FocusedRow.BackColor.IsEmpty) g.DefaultCellStyle.SelectionBackColor = a.FocusedRow.BackColor;
            if (a.FocusedRow.Options.UseForeColor && !a.FocusedRow.ForeColor.IsEmpty) g.DefaultCellStyle.SelectionForeColor = a.FocusedRow.ForeColor;
            foreach (var c in Columns)
            {
                c.Column.HeaderCell.Style.Alignment = Align(c.AppearanceHeader.TextOptions.HAlignment);
                c.Column.SortMode = DataGridViewColumnSortMode.Automatic;
            }
        }

        private static DataGridViewContentAlignment Align(HorzAlignment a) =>
            a == HorzAlignment.Center ? DataGridViewContentAlignment.MiddleCenter : a == HorzAlignment.Far ? DataGridViewContentAlignment.MiddleRight :
            a == HorzAlignment.Near ? DataGridViewContentAlignment.MiddleLeft : DataGridViewContentAlignment.NotSet;

        /// <summary>Column format and alignment, then the RowStyle handlers' colours.</summary>
        private void Grid_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            if (e.RowIndex < 0 || e.ColumnIndex < 0) return;
            var col = Grid.Columns[e.ColumnIndex].Tag as GridColumn;
            if (col != null)
            {
                // The FormatString is applied whatever DisplayFormat.FormatType holds, even None.
                // In XtraGrid a FormatType of None leaves the string unused.
                if (!string.IsNullOrEmpty(col.DisplayFormat.FormatString) && e.Value is IFormattable f)
                {
                    e.Value = f.ToString(col.DisplayFormat.FormatString, null);
                    e.FormattingApplied = true;
                }
                var al = Align(col.AppearanceCell.TextOptions.HAlignment);
                if (al != DataGridViewContentAlignment.NotSet) e.CellStyle.Alignment = al;
                if (col.AppearanceCell.Options.UseForeColor && !col.AppearanceCell.ForeColor.IsEmpty) e.CellStyle.ForeColor = col.AppearanceCell.ForeColor;
            }
            // Only the back and fore colours a handler sets reach the cell; its font and other
            // appearance settings are ignored. The real RowStyle event applies the whole
            // appearance.
            if (RowStyle != null)
            {
                var rs = new RowStyleEventArgs(e.RowIndex);
                RowStyle(this, rs);
                if (!rs.Appearance.BackColor.IsEmpty) e.CellStyle.BackColor = rs.Appearance.BackColor;
                if (!rs.Appearance.ForeColor.IsEmpty) e.CellStyle.ForeColor = rs.Appearance.ForeColor;
            }
        }

        /// <summary>CustomDrawCell: changed colours are used; a handled cell gets its background only.</summary>
        private void Grid_CellPainting(object sender, DataGridViewCellPaintingEventArgs e)
        {
            if (CustomDrawCell == null || e.RowIndex < 0 || e.ColumnIndex < 0) return;
            var args = new RowCellCustomDrawEventArgs(e.RowIndex, Grid.Columns[e.ColumnIndex].Tag as GridColumn, e.Value) { Graphics = e.Graphics, Bounds = e.CellBounds };
            args.Appearance.BackColor = e.CellStyle.BackColor;
            args.Appearance.ForeColor = e.CellStyle.ForeColor;
            CustomDrawCell(this, args);
            // The real grid skips all default painting of a handled cell, background included, and
            // leaves it wholly to the handler.
            if (args.Handled)
            {
                e.PaintBackground(e.ClipBounds, (e.State & DataGridViewElementStates.Selected) != 0);
                e.Handled = true;
            }
            else
            {
                e.CellStyle.BackColor = args.Appearance.BackColor;
                e.CellStyle.ForeColor = args.Appearance.ForeColor;
            }
        }
    }
}
