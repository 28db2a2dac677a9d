// Stand-in for the ColumnDragDataGrid control (namespace and class ColumnDragDataGrid): a Windows
// Forms DataGrid that finds column styles by name, counts the bound rows, edits a column that has a
// series of values with a combo box over its current cell, moves a column whose
// header is dragged onto another one, and lets a row be dragged out with the grid itself as the
// drag data (format "ColumnDragDataGrid.ColumnDragDataGrid"). It holds one table style from its construction.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace ColumnDragDataGrid
{
    public class ColumnDragDataGrid : DataGrid
    {
        private Rectangle _dragBox = Rectangle.Empty;
        private int _draggedColumn = -1;
        private ComboBox _combo;

        public bool ShowColumnWhileDragging { get; set; } = true;
        public bool ShowColumnHeaderWhileDragging { get; set; } = true;

        /// <summary>Column alias, then the series of the column: code, text shown.</summary>
        public Dictionary<string, Dictionary<string, string>> ComboBoxSeries { get; set; }

        protected override void OnCurrentCellChanged(EventArgs e)
        {
            base.OnCurrentCellChanged(e);
            ShowCombo();
        }

        public ColumnDragDataGrid()
        {
            Scroll += (s, e) => HideCombo();
            // The list windows fill TableStyles(0) with their columns; it follows the bound list.
            TableStyles.Add(new DataGridTableStyle());
            DataSourceChanged += (s, e) => { if (DataSource is System.Data.DataView dv) TableStyles[0].MappingName = dv.Table.TableName; };
        }

        /// <summary>Over the current cell of an editable column with a series: a list of the series' texts that writes the chosen code into the cell.</summary>
        private void ShowCombo()
        {
            HideCombo();
            if (ComboBoxSeries == null || ReadOnly || TableStyles.Count == 0) return;
            DataGridCell cell = CurrentCell;
            GridColumnStylesCollection styles = TableStyles[0].GridColumnStyles;
            if (cell.ColumnNumber < 0 || cell.ColumnNumber >= styles.Count || cell.RowNumber < 0 || cell.RowNumber >= RowsCount) return;
            DataGridColumnStyle style = styles[cell.ColumnNumber];
            Dictionary<string, string> series = ComboBoxSeries.FirstOrDefault(kv => string.Equals(kv.Key, style.MappingName, StringComparison.OrdinalIgnoreCase)).Value;
            if (style.ReadOnly || series == null) return;
            _combo = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Bounds = GetCellBounds(cell.RowNumber, cell.ColumnNumber) };
            List<KeyValuePair<string, string>> items = series.ToList();
            foreach (KeyValuePair<string, string> kv in items) _combo.Items.Add(kv.Value);
            _combo.SelectedIndex = items.FindIndex(kv => kv.Key == Convert.ToString(this[cell]));
            _combo.SelectionChangeCommitted += (s, a) => { if (_combo.SelectedIndex >= 0) this[cell] = items[_combo.SelectedIndex].Key; };
            Controls.Add(_combo);
            _combo.BringToFront();
        }

        private void HideCombo()
        {
            if (_combo == null) return;
            Controls.Remove(_combo);
            _combo.Dispose();
            _combo = null;
        }

        /// <summary>Index of the column style mapped to a column, -1 when none is.</summary>
        public int IndexByName(string columnName)
        {
            if (TableStyles.Count == 0) return -1;
            GridColumnStylesCollection styles = TableStyles[0].GridColumnStyles;
            for (int i = 0; i < styles.Count; i++)
                if (string.Equals(styles[i].MappingName, columnName, StringComparison.OrdinalIgnoreCase)) return i;
            return -1;
        }

        /// <summary>Number of rows of the bound list.</summary>
        public int RowsCount
        {
            get
            {
                if (DataSource == null || BindingContext == null) return 0;
                return BindingContext[DataSource, DataMember].Count;
            }
        }

        /// <summary>The current row; -1 while the bound list is empty, as its list manager's position.</summary>
        public new int CurrentRowIndex
        {
            get { return RowsCount == 0 ? -1 : base.CurrentRowIndex; }
            set { base.CurrentRowIndex = value; }
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            HitTestInfo hit = HitTest(e.X, e.Y);
            _draggedColumn = e.Button == MouseButtons.Left && hit.Type == HitTestType.ColumnHeader ? hit.Column : -1;
            _dragBox = e.Button == MouseButtons.Left && (hit.Type == HitTestType.Cell || hit.Type == HitTestType.RowHeader)
                ? new Rectangle(new Point(e.X - SystemInformation.DragSize.Width / 2, e.Y - SystemInformation.DragSize.Height / 2), SystemInformation.DragSize)
                : Rectangle.Empty;
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (e.Button == MouseButtons.Left && _dragBox != Rectangle.Empty && !_dragBox.Contains(e.X, e.Y))
            {
                _dragBox = Rectangle.Empty;
                DoDragDrop(new DataObject(typeof(ColumnDragDataGrid).FullName, this), DragDropEffects.Copy | DragDropEffects.Move);
            }
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            _dragBox = Rectangle.Empty;
            base.OnMouseUp(e);
            HitTestInfo hit = HitTest(e.X, e.Y);
            if (_draggedColumn >= 0 && hit.Type == HitTestType.ColumnHeader && hit.Column != _draggedColumn && TableStyles.Count > 0)
                MoveColumn(_draggedColumn, hit.Column);
            _draggedColumn = -1;
        }

        /// <summary>Puts the column style at index <paramref name="from"/> at index <paramref name="to"/>.</summary>
        private void MoveColumn(int from, int to)
        {
            GridColumnStylesCollection styles = TableStyles[0].GridColumnStyles;
            var order = new List<DataGridColumnStyle>();
            foreach (DataGridColumnStyle s in styles) order.Add(s);
            DataGridColumnStyle moved = order[from];
            order.RemoveAt(from);
            order.Insert(to, moved);
            styles.Clear();
            foreach (DataGridColumnStyle s in order) styles.Add(s);
        }
    }
}
