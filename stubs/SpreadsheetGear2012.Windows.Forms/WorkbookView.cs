// Stands in for SpreadsheetGear.Windows.Forms.WorkbookView: a control that shows the active worksheet's cells and lets the user select and edit them.
using System;
using System.Drawing;
using System.Windows.Forms;
using SpreadsheetGear.Commands;
using SGColor = SpreadsheetGear.Color;

namespace SpreadsheetGear.Windows.Forms
{
    public class WorkbookView : UserControl
    {
        private const int TabHeight = 22;
        private IWorkbook workbook;
        private IWorksheet lastSheet;
        // What the view shows is the model's: the workbook's active sheet, and that sheet's selection.
        private IWorksheet worksheet => workbook?.ActiveWorksheet;
        private NpoiBacked.Worksheet Model => worksheet as NpoiBacked.Worksheet;
        private IRange selection
        {
            get => Model?.Selection ?? worksheet?.Cells[0, 0];
            set { if (Model != null) Model.Selection = value; }
        }
        private IRange activeCell
        {
            get => Model?.ActiveCellRange ?? selection?[0, 0];
            set { if (Model != null) Model.ActiveCellRange = value; }
        }
        private readonly VScrollBar vScroll = new VScrollBar();
        private readonly HScrollBar hScroll = new HScrollBar();
        private readonly TextBox editor = new TextBox { Visible = false, BorderStyle = BorderStyle.FixedSingle };
        private readonly CommandManager commands = new CommandManager();
        private int updates;
        private int displayRow0, displayCol0, displayRow1 = -1, displayCol1 = -1;
        private FormulaBar formulaBar;

        public WorkbookView()
        {
            DoubleBuffered = true;
            BackColor = System.Drawing.Color.White;
            vScroll.Dock = DockStyle.Right;
            hScroll.Dock = DockStyle.Bottom;
            vScroll.Maximum = 1000; hScroll.Maximum = 200;
            vScroll.Scroll += (s, e) => ScrollTo(e.NewValue, -1);
            hScroll.Scroll += (s, e) => ScrollTo(-1, e.NewValue);
            editor.KeyDown += EditorKeyDown;
            editor.PreviewKeyDown += (s, e) => e.IsInputKey |= e.KeyCode == Keys.Tab;
            editor.Leave += (s, e) => { if (editor.Visible) EndEdit(true); };
            Controls.Add(vScroll);
            Controls.Add(hScroll);
            commands.Recording = () => IsHandleCreated && Visible;
            SetStyle(ControlStyles.Selectable, true);
            TabStop = true;
        }

        public WorkbookView(IWorkbook workbook) : this()
        {
            ActiveWorkbook = workbook;
        }

        // ---- events ----
        public event EventHandler<ActiveTabChangedEventArgs> ActiveTabChanged;
        public event EventHandler<CellBeginEditEventArgs> CellBeginEdit;
        public event EventHandler<CellEndEditEventArgs> CellEndEdit;
        public event EventHandler<RangeSelectionChangedEventArgs> RangeSelectionChanged;
        public event EventHandler<RangeSelectionChangingEventArgs> RangeSelectionChanging;
        public event EventHandler<ScrollPositionChangedEventArgs> ScrollPositionChanged;
        public event EventHandler<ShowErrorEventArgs> ShowError;

        // ---- model ----
        public IWorkbookSet ActiveWorkbookSet
        {
            get => workbook?.WorkbookSet;
            set { if (value != null && value.Workbooks.Count > 0) ActiveWorkbook = value.Workbooks[0]; }
        }

        public IWorkbook ActiveWorkbook
        {
            get => workbook;
            set
            {
                Watch(value);
                SetSheet(value?.ActiveWorksheet ?? (value != null && value.Worksheets.Count > 0 ? value.Worksheets[0] : null), false);
            }
        }

        public IWorksheet ActiveWorksheet
        {
            get => worksheet;
            set
            {
                if (value == null) return;
                if (value.Workbook != workbook) Watch(value.Workbook);
                SetSheet(value, true);
            }
        }

        public ISheet ActiveSheet => worksheet;
        public IWorkbookWindowInfo ActiveWorkbookWindowInfo => workbook?.WindowInfo;
        public IWorksheetWindowInfo ActiveWorksheetWindowInfo => worksheet?.WindowInfo;
        public CommandManager ActiveCommandManager => commands;

        private void Watch(IWorkbook book)
        {
            if (workbook is NpoiBacked.Workbook old) old.ViewChanged -= ModelChanged;
            workbook = book;
            if (book is NpoiBacked.Workbook now) now.ViewChanged += ModelChanged;
        }

        // The model changed (values, the active sheet, a selection, scrolling): show it.
        private void ModelChanged(object sender, EventArgs e)
        {
            if (updates > 0) return;
            if (worksheet != lastSheet)
            {
                lastSheet = worksheet;
                UpdateScrollBars();
                ActiveTabChanged?.Invoke(this, new ActiveTabChangedEventArgs());
            }
            Invalidate();
        }

        private void SetSheet(IWorksheet sheet, bool raise)
        {
            if (editor.Visible) EndEdit(true);
            bool changed = sheet != lastSheet;
            if (sheet != null)
            {
                updates++;
                sheet.Select();
                updates--;
            }
            lastSheet = sheet;
            UpdateScrollBars();
            Invalidate();
            formulaBar?.Show(this);
            if (changed && raise) ActiveTabChanged?.Invoke(this, new ActiveTabChangedEventArgs());
        }

        public IRange ActiveCell => activeCell;

        public IRange RangeSelection
        {
            get => selection;
            set
            {
                if (value == null) return;
                if (value.Worksheet != worksheet) SetSheet(value.Worksheet, true);
                Select(value, value[0, 0]);
            }
        }

        private void Select(IRange range, IRange cell)
        {
            var changing = new RangeSelectionChangingEventArgs(range);
            RangeSelectionChanging?.Invoke(this, changing);
            if (changing.Cancel) return;
            selection = range;
            activeCell = cell;
            EnsureVisible(cell.Row, cell.Column);
            Invalidate();
            formulaBar?.Show(this);
            RangeSelectionChanged?.Invoke(this, new RangeSelectionChangedEventArgs(range));
        }

        // ---- settings the callers set ----
        public bool AllowChartExplorer { get; set; }
        /// <summary>
        /// The Allow switches and BackgroundCalculation are only stored, and nothing in this stub
        /// reads them. In SpreadsheetGear's WorkbookView they let the user open the explorers and
        /// the workbook designer, and let calculation run in the background.
        /// </summary>
        public bool AllowEditCommands { get; set; } = true;
        public bool AllowRangeExplorer { get; set; }
        public bool AllowShapeExplorer { get; set; }
        public bool AllowWorkbookDesigner { get; set; }
        public bool AllowWorkbookExplorer { get; set; }
        public bool BackgroundCalculation { get; set; }
        public System.Drawing.Color ExtraColor { get; set; } = SystemColors.AppWorkspace;
        public string WorkbookSetState { get; set; }

        // Limits what is shown to an area of the sheet, as "A1:F20".
        public string DisplayReference
        {
            get => displayRow1 < 0 ? "" : worksheet?.Cells[displayRow0, displayCol0, displayRow1, displayCol1].Address;
            set
            {
                var r = string.IsNullOrEmpty(value) || worksheet == null ? null : worksheet.Cells[value];
                if (r == null) { displayRow0 = displayCol0 = 0; displayRow1 = displayCol1 = -1; }
                else { displayRow0 = r.Row; displayCol0 = r.Column; displayRow1 = r.Row + r.RowCount - 1; displayCol1 = r.Column + r.ColumnCount - 1; }
                Invalidate();
            }
        }

        public FormulaBar FormulaBar
        {
            get => formulaBar;
            set { formulaBar = value; value?.Attach(this); }
        }

        public void BeginUpdate() { updates++; workbook?.WorkbookSet.BeginUpdate(); }
        public void EndUpdate() { if (updates > 0) updates--; workbook?.WorkbookSet.EndUpdate(); if (updates == 0) { UpdateScrollBars(); Invalidate(); } }

        // ---- clipboard ----
        public void Copy()
        {
            if (selection == null) return;
            commands.Execute(new CommandRange.Copy(selection));
            try { Clipboard.SetText(SelectionText()); } catch (Exception) { }
        }

        private void Cut()
        {
            if (selection != null && CanEdit(selection)) commands.Execute(new CommandRange.Cut(selection));
        }

        private void Paste()
        {
            if (selection != null && commands.Clipboard != null && CanEdit(PasteArea(commands.Clipboard))) commands.Execute(new CommandRange.Paste(selection));
            Invalidate();
        }

        // The cells that a paste writes: the selection, or from a single selected cell the size of what was copied.
        private IRange PasteArea(IRange source) => selection.RowCount == 1 && selection.ColumnCount == 1
            ? worksheet.Cells[selection.Row, selection.Column, selection.Row + source.RowCount - 1, selection.Column + source.ColumnCount - 1]
            : selection;

        public void PasteSpecial(PasteType pasteType, PasteOperation pasteOperation, bool skipBlanks, bool transpose)
        {
            var source = commands.Clipboard;
            if (source == null || selection == null || !CanEdit(PasteArea(source))) return;
            commands.Record(workbook);
            source.Copy(selection, pasteType, pasteOperation, skipBlanks, transpose);
            Invalidate();
        }

        private string SelectionText()
        {
            var sb = new System.Text.StringBuilder();
            for (int r = 0; r < Math.Min(selection.RowCount, 10000); r++)
            {
                for (int c = 0; c < Math.Min(selection.ColumnCount, 500); c++)
                {
                    if (c > 0) sb.Append('\t');
                    sb.Append(selection[r, c].Text);
                }
                sb.Append("\r\n");
            }
            return sb.ToString();
        }

        // ---- geometry ----
        private double ZoomFactor => (worksheet?.WindowInfo.Zoom ?? 100) / 100.0;
        private bool Headings => worksheet?.WindowInfo is IWorksheetWindowInfo w && HeadingsShown(w);
        private static bool HeadingsShown(IWorksheetWindowInfo w) { try { return w.DisplayHeadings; } catch (Exception) { return true; } }
        private int HeaderWidth => Headings ? (int)(40 * ZoomFactor) : 0;
        private int HeaderHeight => Headings ? (int)(20 * ZoomFactor) : 0;

        internal double ColumnPixels(int c)
        {
            if (displayCol1 >= 0 && (c < displayCol0 || c > displayCol1)) return 0;
            var col = worksheet.Cells[0, c].EntireColumn;
            if (col.Hidden) return 0;
            // Widths take 7 pixels per character plus 5, whatever the workbook's font is;
            // SpreadsheetGear's WorkbookView measures the characters of the workbook's standard
            // font instead.
            return col.ColumnWidth * 7 + 5 == 5 ? 0 : (col.ColumnWidth * 7 + 5) * ZoomFactor;
        }

        internal double RowPixels(int r)
        {
            if (displayRow1 >= 0 && (r < displayRow0 || r > displayRow1)) return 0;
            var row = worksheet.Cells[r, 0];
            return row.RowHeight * 96 / 72 * ZoomFactor * (row.EntireRow.Hidden ? 0 : 1);
        }

        private double SumColumns(int from, int to) { double x = 0; for (int c = from; c < to; c++) x += ColumnPixels(c); return x; }
        private double SumRows(int from, int to) { double y = 0; for (int r = from; r < to; r++) y += RowPixels(r); return y; }

        public void RangeToLocation(int row, int column, ref double x, ref double y) => RangeToLocation(row, column, ref x, ref y, RangeLocationFlags.None);

        // Without flags the position is measured from the top-left of the sheet; VisibleOnly measures it in the control, after scrolling.
        public void RangeToLocation(int row, int column, ref double x, ref double y, RangeLocationFlags flags)
        {
            if (worksheet == null) { x = y = 0; return; }
            if ((flags & RangeLocationFlags.VisibleOnly) == 0)
            {
                x = HeaderWidth + SumColumns(0, column);
                y = HeaderHeight + SumRows(0, row);
                return;
            }
            var w = worksheet.WindowInfo;
            int sr = w.SplitRows, sc = w.SplitColumns;
            x = HeaderWidth + (column < sc ? SumColumns(0, column) : SumColumns(0, sc) + (column >= w.ScrollColumn ? SumColumns(w.ScrollColumn, column) : -SumColumns(column, w.ScrollColumn)));
            y = HeaderHeight + (row < sr ? SumRows(0, row) : SumRows(0, sr) + (row >= w.ScrollRow ? SumRows(w.ScrollRow, row) : -SumRows(row, w.ScrollRow)));
        }

        public IRange LocationToRange(Point p) => LocationToRange(p.X, p.Y);

        public IRange LocationToRange(double px, double py)
        {
            if (worksheet == null) return null;
            var w = worksheet.WindowInfo;
            int row = Locate(py - HeaderHeight, w.SplitRows, w.ScrollRow, RowPixels, displayRow1 >= 0 ? displayRow1 : worksheet.WorkbookSet.MaxRows - 1);
            int col = Locate(px - HeaderWidth, w.SplitColumns, w.ScrollColumn, ColumnPixels, displayCol1 >= 0 ? displayCol1 : worksheet.WorkbookSet.MaxColumns - 1);
            return worksheet.Cells[row, col];
        }

        private static int Locate(double offset, int split, int scroll, Func<int, double> size, int max)
        {
            double pos = 0;
            for (int i = 0; i < split; i++) { double s = size(i); if (offset < pos + s) return i; pos += s; }
            for (int i = Math.Max(split, scroll); i < max; i++) { double s = size(i); if (offset < pos + s) return i; pos += s; }
            return max;
        }

        // ---- scrolling ----
        private void ScrollTo(int row, int column)
        {
            if (worksheet == null) return;
            var w = worksheet.WindowInfo;
            if (row >= 0) w.ScrollRow = Math.Max(row, w.SplitRows);
            if (column >= 0) w.ScrollColumn = Math.Max(column, w.SplitColumns);
            UpdateScrollBars();
            Invalidate();
            ScrollPositionChanged?.Invoke(this, new ScrollPositionChangedEventArgs());
        }

        private void EnsureVisible(int row, int column)
        {
            if (worksheet == null) return;
            var w = worksheet.WindowInfo;
            int newRow = w.ScrollRow, newCol = w.ScrollColumn;
            if (row >= w.SplitRows)
            {
                if (row < w.ScrollRow) newRow = row;
                else while (newRow < row && SumRows(newRow, row + 1) > ClientSize.Height - HeaderHeight - hScroll.Height - TabHeight - SumRows(0, w.SplitRows)) newRow++;
            }
            if (column >= w.SplitColumns)
            {
                if (column < w.ScrollColumn) newCol = column;
                else while (newCol < column && SumColumns(newCol, column + 1) > ClientSize.Width - HeaderWidth - vScroll.Width - SumColumns(0, w.SplitColumns)) newCol++;
            }
            if (newRow != w.ScrollRow || newCol != w.ScrollColumn) ScrollTo(newRow, newCol);
        }

        private void UpdateScrollBars()
        {
            if (worksheet == null) return;
            var used = worksheet.UsedRange;
            vScroll.Maximum = Math.Max(100, used.Row + used.RowCount + 50);
            hScroll.Maximum = Math.Max(30, used.Column + used.ColumnCount + 10);
            var w = worksheet.WindowInfo;
            vScroll.Value = Math.Min(vScroll.Maximum, w.ScrollRow);
            hScroll.Value = Math.Min(hScroll.Maximum, w.ScrollColumn);
            var bw = workbook?.WindowInfo;
            vScroll.Visible = bw == null || bw.DisplayVerticalScrollBar;
            hScroll.Visible = bw == null || bw.DisplayHorizontalScrollBar;
        }

        // ---- painting ----
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (worksheet == null) { e.Graphics.Clear(ExtraColor); return; }
            try { Paint(e.Graphics); }
            catch (Exception) { }
        }

        /// <summary>
        /// Only fills, gridlines, cell text, headings, the selection outline and sheet tabs are
        /// painted here. Cell borders, pictures, charts and other shapes are not drawn, unlike
        /// SpreadsheetGear's WorkbookView, which draws them.
        /// </summary>
        private new void Paint(Graphics g)
        {
            var w = worksheet.WindowInfo;
            int width = ClientSize.Width - (vScroll.Visible ? vScroll.Width : 0);
            int height = ClientSize.Height - (hScroll.Visible ? hScroll.Height : 0) - (TabsShown ? TabHeight : 0);
            g.Clear(System.Drawing.Color.White);
            var rows = new System.Collections.Generic.List<(int index, float pos, float size)>();
            var cols = new System.Collections.Generic.List<(int index, float pos, float size)>();
            float y = HeaderHeight;
            for (int r = 0; r < w.SplitRows; r++) { float s = (float)RowPixels(r); rows.Add((r, y, s)); y += s; }
            for (int r = w.ScrollRow; y < height && r < worksheet.WorkbookSet.MaxRows; r++) { float s = (float)RowPixels(r); rows.Add((r, y, s)); y += s; if (displayRow1 >= 0 && r > displayRow1) break; }
            float x = HeaderWidth;
            for (int c = 0; c < w.SplitColumns; c++) { float s = (float)ColumnPixels(c); cols.Add((c, x, s)); x += s; }
            for (int c = w.ScrollColumn; x < width && c < worksheet.WorkbookSet.MaxColumns; c++) { float s = (float)ColumnPixels(c); cols.Add((c, x, s)); x += s; if (displayCol1 >= 0 && c > displayCol1) break; }
            var merges = Model?.Npoi.MergedRegions ?? new System.Collections.Generic.List<NPOI.SS.Util.CellRangeAddress>();
            bool grid = true;
            try { grid = w.DisplayGridlines; } catch (Exception) { }
            using (var gridPen = new Pen(System.Drawing.Color.FromArgb(218, 220, 221)))
            using (var sf = new StringFormat(StringFormatFlags.NoWrap) { LineAlignment = StringAlignment.Center, Trimming = StringTrimming.None })
            {
                foreach (var rr in rows)
                {
                    if (rr.size <= 0) continue;
                    foreach (var cc in cols)
                    {
                        if (cc.size <= 0) continue;
                        var rect = new RectangleF(cc.pos, rr.pos, cc.size, rr.size);
                        var cell = worksheet.Cells[rr.index, cc.index];
                        NPOI.SS.Util.CellRangeAddress region = null;
                        foreach (var m in merges) if (m.IsInRange(rr.index, cc.index)) { region = m; break; }
                        bool merged = region != null;
                        var merge = merged ? worksheet.Cells[region.FirstRow, region.FirstColumn, region.LastRow, region.LastColumn] : null;
                        if (merged)
                        {
                            // a merged area is painted once, from its top-left cell (or its first visible cell)
                            bool first = (rr.index == merge.Row || rr.index == rows[0].index || rr.index == w.ScrollRow) && (cc.index == merge.Column || cc.index == cols[0].index || cc.index == w.ScrollColumn);
                            if (!first) continue;
                            double mx = 0, my = 0, mx2 = 0, my2 = 0;
                            RangeToLocation(Math.Max(merge.Row, rr.index), Math.Max(merge.Column, cc.index), ref mx, ref my, RangeLocationFlags.VisibleOnly);
                            RangeToLocation(merge.Row + merge.RowCount, merge.Column + merge.ColumnCount, ref mx2, ref my2, RangeLocationFlags.VisibleOnly);
                            rect = new RectangleF((float)mx, (float)my, (float)(mx2 - mx), (float)(my2 - my));
                            cell = merge[0, 0];
                        }
                        var fill = cell.Interior.Color;
                        if (fill.A != 0) using (var b = new SolidBrush(System.Drawing.Color.FromArgb(fill.ToArgb()))) g.FillRectangle(b, rect);
                        else if (merged) g.FillRectangle(Brushes.White, rect);
                        if (grid) g.DrawRectangle(gridPen, rect.X, rect.Y, rect.Width, rect.Height);
                        string text = cell.Text;
                        if (!string.IsNullOrEmpty(text))
                        {
                            var f = cell.Font;
                            var style = (f.Bold ? FontStyle.Bold : 0) | (f.Italic ? FontStyle.Italic : 0) | (f.Underline != UnderlineStyle.None ? FontStyle.Underline : 0) | (f.Strikethrough ? FontStyle.Strikeout : 0);
                            using (var font = new Font(f.Name ?? "Arial", (float)Math.Max(1, f.Size * ZoomFactor), style))
                            using (var brush = new SolidBrush(System.Drawing.Color.FromArgb(f.Color.ToArgb() | unchecked((int)0xFF000000))))
                            {
                                var h = cell.HorizontalAlignment;
                                var v = cell.VerticalAlignment;
                                sf.LineAlignment = v == VAlign.Top ? StringAlignment.Near : v == VAlign.Center ? StringAlignment.Center : StringAlignment.Far;
                                sf.FormatFlags = cell.WrapText ? 0 : StringFormatFlags.NoWrap;
                                sf.Alignment = h == HAlign.Center || h == HAlign.CenterAcrossSelection ? StringAlignment.Center : h == HAlign.Right || h == HAlign.General && cell.Value is double ? StringAlignment.Far : StringAlignment.Near;
                                g.DrawString(text, font, brush, rect, sf);
                            }
                        }
                    }
                }
                if (Headings)
                {
                    using (var hb = new SolidBrush(SystemColors.Control))
                    using (var hf = new Font("Arial", (float)(8 * ZoomFactor)))
                    {
                        sf.Alignment = StringAlignment.Center;
                        g.FillRectangle(hb, 0, 0, width, HeaderHeight);
                        g.FillRectangle(hb, 0, 0, HeaderWidth, height);
                        foreach (var cc in cols) if (cc.size > 0) { g.DrawRectangle(SystemPens.ControlDark, cc.pos, 0, cc.size, HeaderHeight); g.DrawString(ColumnName(cc.index), hf, SystemBrushes.ControlText, new RectangleF(cc.pos, 0, cc.size, HeaderHeight), sf); }
                        foreach (var rr in rows) if (rr.size > 0) { g.DrawRectangle(SystemPens.ControlDark, 0, rr.pos, HeaderWidth, rr.size); g.DrawString((rr.index + 1).ToString(), hf, SystemBrushes.ControlText, new RectangleF(0, rr.pos, HeaderWidth, rr.size), sf); }
                    }
                }
            }
            if (selection != null)
            {
                double sx = 0, sy = 0, ex = 0, ey = 0;
                RangeToLocation(selection.Row, selection.Column, ref sx, ref sy, RangeLocationFlags.VisibleOnly);
                int lastRow = rows.Count > 0 ? rows[rows.Count - 1].index + 1 : 0, lastCol = cols.Count > 0 ? cols[cols.Count - 1].index + 1 : 0;
                RangeToLocation(Math.Min(selection.Row + selection.RowCount, lastRow), Math.Min(selection.Column + selection.ColumnCount, lastCol), ref ex, ref ey, RangeLocationFlags.VisibleOnly);
                using (var pen = new Pen(System.Drawing.Color.FromArgb(33, 115, 70), 2))
                    g.DrawRectangle(pen, (float)sx, (float)sy, (float)Math.Min(ex - sx, width), (float)Math.Min(ey - sy, height));
            }
            if (TabsShown) PaintTabs(g, height);
        }

        private static string ColumnName(int c)
        {
            string s = "";
            for (c++; c > 0; c = (c - 1) / 26) s = (char)('A' + (c - 1) % 26) + s;
            return s;
        }

        private bool TabsShown => workbook != null && (workbook.WindowInfo?.DisplayWorkbookTabs ?? true);

        private System.Collections.Generic.List<(RectangleF rect, IWorksheet sheet)> tabs = new System.Collections.Generic.List<(RectangleF, IWorksheet)>();

        private void PaintTabs(Graphics g, int top)
        {
            tabs.Clear();
            float x = 2;
            using (var font = new Font("Arial", 8))
                foreach (IWorksheet s in workbook.Worksheets)
                {
                    if (s.Visible != SheetVisibility.Visible) continue;
                    float wdt = g.MeasureString(s.Name, font).Width + 12;
                    var rect = new RectangleF(x, top, wdt, TabHeight - 2);
                    g.FillRectangle(s == worksheet ? Brushes.White : SystemBrushes.Control, rect);
                    g.DrawRectangle(SystemPens.ControlDark, rect.X, rect.Y, rect.Width, rect.Height);
                    g.DrawString(s.Name, font, SystemBrushes.ControlText, x + 6, top + 4);
                    tabs.Add((rect, s));
                    x += wdt;
                }
        }

        // ---- input ----
        protected override void OnMouseDown(MouseEventArgs e)
        {
            // A selection is made here only by a click or a shift-click, since dragging the mouse
            // does not extend it as it does in SpreadsheetGear's WorkbookView.
            base.OnMouseDown(e);
            Focus();
            if (worksheet == null) return;
            foreach (var t in tabs)
                if (t.rect.Contains(e.Location)) { if (editor.Visible) EndEdit(true); SetSheet(t.sheet, true); return; }
            if (e.X < HeaderWidth && e.Y < HeaderHeight) return;
            var cell = LocationToRange(new Point(Math.Max(e.X, HeaderWidth), Math.Max(e.Y, HeaderHeight)));
            if (editor.Visible) EndEdit(true);
            // a click on a heading selects the whole column or row
            if (e.Y < HeaderHeight) { var col = cell.EntireColumn; Select(col, worksheet.Cells[worksheet.WindowInfo.ScrollRow, cell.Column]); return; }
            if (e.X < HeaderWidth) { var row = cell.EntireRow; Select(row, worksheet.Cells[cell.Row, worksheet.WindowInfo.ScrollColumn]); return; }
            if ((ModifierKeys & Keys.Shift) != 0 && activeCell != null)
            {
                int r1 = Math.Min(activeCell.Row, cell.Row), c1 = Math.Min(activeCell.Column, cell.Column);
                int r2 = Math.Max(activeCell.Row, cell.Row), c2 = Math.Max(activeCell.Column, cell.Column);
                Select(worksheet.Cells[r1, c1, r2, c2], activeCell);
            }
            else Select(cell.MergeArea, cell.MergeArea[0, 0]);
        }

        protected override void OnMouseDoubleClick(MouseEventArgs e)
        {
            base.OnMouseDoubleClick(e);
            if (worksheet != null && e.X >= HeaderWidth && e.Y >= HeaderHeight) StartEdit(null);
        }

        protected override void OnMouseWheel(MouseEventArgs e)
        {
            base.OnMouseWheel(e);
            if (worksheet != null) ScrollTo(Math.Max(0, worksheet.WindowInfo.ScrollRow - Math.Sign(e.Delta) * 3), -1);
        }

        protected override bool IsInputKey(Keys keyData)
        {
            switch (keyData & Keys.KeyCode)
            {
                case Keys.Up: case Keys.Down: case Keys.Left: case Keys.Right: case Keys.Tab: case Keys.Enter: return true;
            }
            return base.IsInputKey(keyData);
        }

        // A character typed on the view is the cell's entry, not a mnemonic of the form's menus.
        protected override bool IsInputChar(char charCode) => !char.IsControl(charCode) || base.IsInputChar(charCode);

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            if (e.Handled || worksheet == null || activeCell == null) return;
            int r = activeCell.Row, c = activeCell.Column;
            switch (e.KeyCode)
            {
                case Keys.Up when e.Shift: case Keys.Down when e.Shift: case Keys.Left when e.Shift: case Keys.Right when e.Shift:
                    Extend(e.KeyCode);
                    e.Handled = true;
                    return;
                case Keys.Home when e.Control: r = 0; c = 0; break;
                case Keys.Home: c = 0; break;
                case Keys.Up: r = Math.Max(0, r - 1); break;
                case Keys.Down: case Keys.Enter: r++; break;
                case Keys.Left: c = Math.Max(0, c - 1); break;
                case Keys.Right: case Keys.Tab: c++; break;
                case Keys.PageDown: r += 20; break;
                case Keys.PageUp: r = Math.Max(0, r - 20); break;
                case Keys.F2: StartEdit(null); return;
                case Keys.Delete:
                    if (CanEdit(selection)) { commands.Record(workbook); selection.ClearContents(); Invalidate(); }
                    return;
                case Keys.Z when e.Control: commands.Undo(); Invalidate(); return;
                case Keys.Y when e.Control: commands.Redo(); Invalidate(); return;
                case Keys.C when e.Control: Copy(); return;
                case Keys.X when e.Control: Cut(); return;
                case Keys.V when e.Control: Paste(); return;
                default: return;
            }
            e.Handled = true;
            var cell = worksheet.Cells[r, c];
            Select(cell, cell);
        }

        // Shift and an arrow grow or shrink the selection from the active cell.
        private void Extend(Keys key)
        {
            var sel = selection;
            int r1 = sel.Row, c1 = sel.Column, r2 = sel.Row + sel.RowCount - 1, c2 = sel.Column + sel.ColumnCount - 1;
            bool atTop = activeCell.Row == r2 && r2 > r1, atLeft = activeCell.Column == c2 && c2 > c1;
            switch (key)
            {
                case Keys.Down: if (atTop) r1++; else r2++; break;
                case Keys.Up: if (r2 > activeCell.Row) r2--; else r1 = Math.Max(0, r1 - 1); break;
                case Keys.Right: if (atLeft) c1++; else c2++; break;
                case Keys.Left: if (c2 > activeCell.Column) c2--; else c1 = Math.Max(0, c1 - 1); break;
            }
            Select(worksheet.Cells[r1, c1, r2, c2], activeCell);
        }

        protected override void OnKeyPress(KeyPressEventArgs e)
        {
            base.OnKeyPress(e);
            if (e.Handled || char.IsControl(e.KeyChar) || worksheet == null) return;
            StartEdit(e.KeyChar.ToString());
            e.Handled = true;
        }

        private bool CanEdit(IRange range)
        {
            if (range == null) return false;
            if (worksheet.ProtectContents && (range.Locked || !range.LockedDefined))
            {
                var args = new ShowErrorEventArgs("Locked cells cannot be modified.");
                ShowError?.Invoke(this, args);
                if (!args.Handled) MessageBox.Show(this, args.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return false;
            }
            return true;
        }

        // Opens the in-cell editor; the entry is written when the user presses Enter or leaves the cell.
        private void StartEdit(string initial)
        {
            if (activeCell == null || editor.Visible || !CanEdit(activeCell)) return;
            var args = new CellBeginEditEventArgs();
            CellBeginEdit?.Invoke(this, args);
            if (args.Cancel) return;
            double x = 0, y = 0, x2 = 0, y2 = 0;
            var area = activeCell.MergeArea;
            RangeToLocation(area.Row, area.Column, ref x, ref y, RangeLocationFlags.VisibleOnly);
            RangeToLocation(area.Row + area.RowCount, area.Column + area.ColumnCount, ref x2, ref y2, RangeLocationFlags.VisibleOnly);
            Controls.Add(editor);
            editor.SetBounds((int)x, (int)y, Math.Max(40, (int)(x2 - x)), Math.Max(18, (int)(y2 - y)));
            editor.Text = initial ?? activeCell.Formula;
            editor.Visible = true;
            editor.Focus();
            editor.SelectionStart = editor.Text.Length;
        }

        private void EditorKeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Enter || e.KeyCode == Keys.Tab) { e.Handled = e.SuppressKeyPress = true; if (EndEdit(true)) { Focus(); OnKeyDown(new KeyEventArgs(e.KeyCode)); } }
            else if (e.KeyCode == Keys.Escape) { e.Handled = e.SuppressKeyPress = true; CancelEdit(); }
        }

        internal bool EndEdit(bool commit)
        {
            if (!editor.Visible) return true;
            string entry = editor.Text;
            if (commit)
            {
                var args = new CellEndEditEventArgs(entry);
                CellEndEdit?.Invoke(this, args);
                if (args.Cancel) { CancelEdit(); return false; }
                commands.Record(workbook);
                try
                {
                    activeCell.Formula = entry;
                    if (workbook.WorkbookSet.Calculation == Calculation.Automatic) workbook.WorkbookSet.Calculate();
                    workbook.IsModified = true;
                }
                catch (Exception ex)
                {
                    var err = new ShowErrorEventArgs(ex.Message);
                    ShowError?.Invoke(this, err);
                    if (!err.Handled) MessageBox.Show(this, err.Message);
                }
            }
            HideEditor();
            Invalidate();
            formulaBar?.Show(this);
            return true;
        }

        public void CancelEdit()
        {
            HideEditor();
            Invalidate();
        }

        // The editor leaves the view's controls while hidden: a container gives the focus back to its last active
        // control, and the view's keys would go to the hidden editor.
        private void HideEditor()
        {
            editor.Visible = false;
            Controls.Remove(editor);
        }

        internal void SetEntry(string entry)
        {
            if (activeCell == null || !CanEdit(activeCell)) return;
            var args = new CellEndEditEventArgs(entry);
            CellEndEdit?.Invoke(this, args);
            if (args.Cancel) return;
            commands.Record(workbook);
            activeCell.Formula = entry;
            workbook.IsModified = true;
            Invalidate();
        }

        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            Invalidate();
        }
    }
}
