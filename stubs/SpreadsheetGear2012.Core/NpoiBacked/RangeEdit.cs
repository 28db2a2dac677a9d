// Stands in for SpreadsheetGear: copying, inserting, deleting, finding, replacing and sorting cells of a range.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using NPOI.SS.UserModel;
using NPOI.SS.Util;

namespace SpreadsheetGear.NpoiBacked
{
    // What one cell holds, taken before a copy or a move writes anything.
    internal sealed class CellSnapshot
    {
        public CellType Type;
        public object Value;
        public string Formula;
        public ICellStyle Style;
        public StyleSpec Spec;

        public static CellSnapshot Take(Worksheet ws, int r, int c)
        {
            var cell = ws.GetCell(r, c);
            var st = ws.StyleAt(r, c);
            var s = new CellSnapshot { Style = st, Spec = ws.Book.Styles.Spec(st), Type = CellType.Blank };
            if (cell == null) return s;
            s.Type = cell.CellType;
            if (s.Type == CellType.Formula) s.Formula = cell.CellFormula;
            s.Value = ws.ValueOf(cell);
            if (s.Value == null && s.Type != CellType.Formula) s.Type = CellType.Blank;
            return s;
        }

        public void WriteValue(Worksheet ws, int r, int c)
        {
            if (Value == null) { ws.GetCell(r, c)?.SetBlank(); return; }
            var cell = ws.GetValueCell(r, c);
            switch (Value)
            {
                case double d: cell.SetCellValue(d); break;
                case string t: cell.SetCellValue(t); break;
                case bool b: cell.SetCellValue(b); break;
                case ValueError e: cell.SetCellErrorValue(Worksheet.CodeOf(e)); break;
            }
        }

        public ICellStyle StyleIn(Worksheet ws) => ws.Book == null ? Style : ws.Book.Styles.StyleFor(Spec);
    }

    public partial class CellRange
    {
        public void Copy(IRange destination) => Copy(destination, PasteType.All, PasteOperation.None, false, false);

        public void Copy(IRange destination, PasteType pasteType = PasteType.All, PasteOperation pasteOperation = PasteOperation.None, bool skipBlanks = false, bool transpose = false)
        {
            var d = (CellRange)destination;
            if (!Clip(out int r1, out int c1, out int r2, out int c2)) return;
            int rows = r2 - r1 + 1, cols = c2 - c1 + 1;
            var snap = new CellSnapshot[rows, cols];
            for (int r = 0; r < rows; r++)
                for (int c = 0; c < cols; c++)
                    snap[r, c] = CellSnapshot.Take(Ws, r1 + r, c1 + c);
            var merges = Ws.Npoi.MergedRegions.Where(m => m.FirstRow >= r1 && m.LastRow <= r2 && m.FirstColumn >= c1 && m.LastColumn <= c2).ToList();
            int outRows = transpose ? cols : rows, outCols = transpose ? rows : cols;
            int tilesR = Math.Max(1, d.RowCount % outRows == 0 && !d.IsWholeColumns ? d.RowCount / outRows : 1);
            int tilesC = Math.Max(1, d.ColumnCount % outCols == 0 && !d.IsWholeRows ? d.ColumnCount / outCols : 1);
            if ((long)tilesR * tilesC * outRows * outCols > 20000000) { tilesR = tilesC = 1; }
            var dw = d.Ws;
            bool sameBook = dw.Book == Ws.Book;
            // No paste type copies cell comments here, not even PasteType.All, so
            // PasteType.Comments writes nothing. SpreadsheetGear, like Excel, pastes comments with
            // All and with Comments.
            bool values = pasteType == PasteType.All || pasteType == PasteType.AllExceptBorders || pasteType == PasteType.Formulas || pasteType == PasteType.FormulasAndNumberFormats || pasteType == PasteType.Values || pasteType == PasteType.ValuesAndNumberFormats;
            bool formulas = values && pasteType != PasteType.Values && pasteType != PasteType.ValuesAndNumberFormats;
            bool formats = pasteType == PasteType.All || pasteType == PasteType.Formats || pasteType == PasteType.AllExceptBorders;
            bool numberFormats = pasteType == PasteType.FormulasAndNumberFormats || pasteType == PasteType.ValuesAndNumberFormats;
            for (int tr = 0; tr < tilesR; tr++)
                for (int tc = 0; tc < tilesC; tc++)
                    for (int r = 0; r < rows; r++)
                        for (int c = 0; c < cols; c++)
                        {
                            var s = snap[r, c];
                            int or = transpose ? c : r, oc = transpose ? r : c;
                            int dr = d.R1 + (r1 - R1) * (transpose ? 0 : 1) + tr * outRows + or, dc = d.C1 + (c1 - C1) * (transpose ? 0 : 1) + tc * outCols + oc;
                            if (dr > dw.MaxRow || dc > dw.MaxCol) continue;
                            if (skipBlanks && s.Type == CellType.Blank) continue;
                            if (values)
                            {
                                if (pasteOperation != PasteOperation.None && s.Value is double sv && s.Formula == null)
                                {
                                    double cur = dw.ValueOf(dw.GetCell(dr, dc)) is double cv ? cv : 0;
                                    double res = pasteOperation == PasteOperation.Add ? cur + sv : pasteOperation == PasteOperation.Subtract ? cur - sv : pasteOperation == PasteOperation.Multiply ? cur * sv : (sv == 0 ? double.NaN : cur / sv);
                                    if (double.IsNaN(res)) dw.GetOrCreateCell(dr, dc).SetCellErrorValue(7); else dw.GetOrCreateCell(dr, dc).SetCellValue(res);
                                }
                                else if (formulas && s.Formula != null)
                                {
                                    string f = Refs.ShiftRelative(s.Formula, dr - (r1 + r), dc - (c1 + c), dw.MaxRow, dw.MaxCol);
                                    try { dw.SetFormulaRaw(dw.GetOrCreateCell(dr, dc), f); }
                                    catch (Exception) { s.WriteValue(dw, dr, dc); }
                                }
                                else s.WriteValue(dw, dr, dc);
                            }
                            if (formats)
                            {
                                var st = sameBook ? s.Style : dw.Book.Styles.StyleFor(s.Spec);
                                if (pasteType == PasteType.AllExceptBorders)
                                {
                                    var spec = s.Spec.Clone();
                                    var cur = dw.SpecAt(dr, dc);
                                    spec.Border = (int[])cur.Border.Clone();
                                    spec.BorderColor = (int?[])cur.BorderColor.Clone();
                                    st = dw.Book.Styles.StyleFor(spec);
                                }
                                var cell = dw.GetCell(dr, dc);
                                if (cell != null || st.Index != dw.StyleAt(dr, dc).Index) (cell ?? dw.GetOrCreateCell(dr, dc)).CellStyle = st;
                            }
                            else if (numberFormats)
                            {
                                string f = s.Spec.Format;
                                if (dw.SpecAt(dr, dc).Format != f) dw.ApplyStyle(dr, dc, dr, dc, "fmt=" + f, x => x.Format = f);
                            }
                        }
            if (pasteType == PasteType.ColumnWidths || (pasteType == PasteType.All && IsWholeColumns))
                for (int c = C1; c <= C2 && d.C1 + c - C1 <= dw.MaxCol; c++) dw.Npoi.SetColumnWidth(d.C1 + c - C1, Ws.Npoi.GetColumnWidth(c));
            if (pasteType == PasteType.All && IsWholeRows)
                for (int r = r1; r <= r2; r++)
                {
                    var sr = Ws.Npoi.GetRow(r);
                    if (sr == null) continue;
                    var drow = dw.Npoi.GetRow(d.R1 + r - R1) ?? dw.Npoi.CreateRow(d.R1 + r - R1);
                    drow.Height = sr.Height;
                    drow.ZeroHeight = sr.ZeroHeight;
                }
            if (formats && !transpose)
            {
                for (int tr = 0; tr < tilesR; tr++)
                    for (int tc = 0; tc < tilesC; tc++)
                    {
                        int offR = d.R1 - R1 + tr * outRows, offC = d.C1 - C1 + tc * outCols;
                        new CellRange(dw, r1 + offR, c1 + offC, r2 + offR, c2 + offC).UnMerge();
                        foreach (var m in merges)
                            dw.Npoi.AddMergedRegion(new CellRangeAddress(m.FirstRow + offR, m.LastRow + offR, m.FirstColumn + offC, m.LastColumn + offC));
                    }
            }
            dw.Book.Changed();
        }

        public void Insert() => Insert(RowCount >= ColumnCount || IsWholeRows ? InsertShiftDirection.Down : InsertShiftDirection.Right);

        public void Insert(InsertShiftDirection shift)
        {
            if (IsWholeRows && !IsWholeColumns) Structure.InsertRows(Ws, R1, RowCount);
            else if (IsWholeColumns && !IsWholeRows) Structure.InsertColumns(Ws, C1, ColumnCount);
            else if (shift == InsertShiftDirection.Down) Structure.MoveBlock(Ws, R1, C1, Ws.LastRow, C2, RowCount, 0);
            else Structure.MoveBlock(Ws, R1, C1, R2, Math.Max(C2, Ws.LastCol), 0, ColumnCount);
            Book.Changed();
        }

        public void Delete() => Delete(RowCount >= ColumnCount || IsWholeRows ? DeleteShiftDirection.Up : DeleteShiftDirection.Left);

        public void Delete(DeleteShiftDirection shift)
        {
            if (IsWholeRows && !IsWholeColumns) Structure.DeleteRows(Ws, R1, RowCount);
            else if (IsWholeColumns && !IsWholeRows) Structure.DeleteColumns(Ws, C1, ColumnCount);
            else
            {
                ClearContents();
                if (shift == DeleteShiftDirection.Up) Structure.MoveBlock(Ws, R2 + 1, C1, Math.Max(R2 + 1, Ws.LastRow), C2, -RowCount, 0);
                else Structure.MoveBlock(Ws, R1, C2 + 1, R2, Math.Max(C2 + 1, Ws.LastCol), 0, -ColumnCount);
            }
            Book.Changed();
        }

        private string SearchText(ICell cell, FindLookIn lookIn) => lookIn == FindLookIn.Formulas ? Ws.FormulaOf(cell) : Ws.TextOf(cell);

        private static bool Matches(string text, string what, LookAt lookAt, bool matchCase)
        {
            var cmp = matchCase ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
            return lookAt == LookAt.Whole ? string.Equals(text, what, cmp) : text.IndexOf(what, cmp) >= 0;
        }

        public IRange Find(object what, IRange after, FindLookIn lookIn, LookAt lookAt, SearchOrder searchOrder, SearchDirection searchDirection, bool matchCase)
        {
            string w = what is double dv ? dv.ToString(Ws.Culture) : Convert.ToString(what, Ws.Culture) ?? "";
            var cells = ExistingCells().Where(c => c.CellType != CellType.Blank).ToList();
            cells = searchOrder == SearchOrder.ByRows
                ? cells.OrderBy(c => c.RowIndex).ThenBy(c => c.ColumnIndex).ToList()
                : cells.OrderBy(c => c.ColumnIndex).ThenBy(c => c.RowIndex).ToList();
            if (searchDirection == SearchDirection.Previous) cells.Reverse();
            int start = 0;
            if (after is CellRange a)
            {
                Func<ICell, bool> beyond = searchOrder == SearchOrder.ByRows
                    ? (Func<ICell, bool>)(c => c.RowIndex > a.R1 || c.RowIndex == a.R1 && c.ColumnIndex > a.C1)
                    : c => c.ColumnIndex > a.C1 || c.ColumnIndex == a.C1 && c.RowIndex > a.R1;
                if (searchDirection == SearchDirection.Previous) { var f = beyond; beyond = c => !f(c) && !(c.RowIndex == a.R1 && c.ColumnIndex == a.C1); }
                start = cells.FindIndex(c => beyond(c));
                if (start < 0) start = 0;
            }
            for (int i = 0; i < cells.Count; i++)
            {
                var cell = cells[(start + i) % cells.Count];
                if (Matches(SearchText(cell, lookIn), w, lookAt, matchCase)) return new CellRange(Ws, cell.RowIndex, cell.ColumnIndex, cell.RowIndex, cell.ColumnIndex);
            }
            return null;
        }

        public bool Replace(string what, string replacement, LookAt lookAt, SearchOrder searchOrder, bool matchCase)
        {
            bool any = false;
            var cmp = matchCase ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
            foreach (var cell in ExistingCells().ToList())
            {
                string f = Ws.FormulaOf(cell);
                if (f == "" || !Matches(f, what, lookAt, matchCase)) continue;
                string n = lookAt == LookAt.Whole ? replacement : ReplaceAll(f, what, replacement ?? "", cmp);
                Ws.Enter(cell.RowIndex, cell.ColumnIndex, n);
                any = true;
            }
            return any;
        }

        private static string ReplaceAll(string s, string what, string with, StringComparison cmp)
        {
            if (string.IsNullOrEmpty(what)) return s;
            var sb = new System.Text.StringBuilder();
            int i = 0;
            while (true)
            {
                int j = s.IndexOf(what, i, cmp);
                if (j < 0) { sb.Append(s, i, s.Length - i); break; }
                sb.Append(s, i, j - i).Append(with);
                i = j + what.Length;
            }
            return sb.ToString();
        }

        public void Sort(SortOrientation orientation, bool matchCase, params SortKey[] keys)
        {
            if (keys == null || keys.Length == 0 || keys.All(k => k == null)) return;
            if (!Clip(out int r1, out int c1, out int r2, out int c2)) return;
            bool byRows = orientation == SortOrientation.Rows;
            int lines = byRows ? r2 - r1 + 1 : c2 - c1 + 1, width = byRows ? c2 - c1 + 1 : r2 - r1 + 1;
            var snap = new CellSnapshot[lines][];
            for (int i = 0; i < lines; i++)
            {
                snap[i] = new CellSnapshot[width];
                for (int j = 0; j < width; j++) snap[i][j] = byRows ? CellSnapshot.Take(Ws, r1 + i, c1 + j) : CellSnapshot.Take(Ws, r1 + j, c1 + i);
            }
            var order = Enumerable.Range(0, lines).ToList();
            var cmp = matchCase ? StringComparer.Ordinal : StringComparer.OrdinalIgnoreCase;
            int Compare(int a, int b)
            {
                foreach (var k in keys)
                {
                    if (k == null) continue;
                    int j = (byRows ? k.Key - C1 + (C1 - c1) : k.Key - R1 + (R1 - r1));
                    if (j < 0 || j >= width) j = Math.Max(0, Math.Min(width - 1, k.Key));
                    object va = snap[a][j].Value, vb = snap[b][j].Value;
                    if (va == null && vb == null) continue;
                    if (va == null) return 1;
                    if (vb == null) return -1;
                    int res = CompareValues(va, vb, k.DataOption == SortDataOption.TextAsNumbers, cmp);
                    if (res != 0) return k.Order == SortOrder.Descending ? -res : res;
                }
                return a.CompareTo(b);
            }
            order.Sort(Compare);
            for (int i = 0; i < lines; i++)
            {
                int from = order[i];
                for (int j = 0; j < width; j++)
                {
                    var s = snap[from][j];
                    int r = byRows ? r1 + i : r1 + j, c = byRows ? c1 + j : c1 + i;
                    if (s.Formula != null)
                    {
                        string f = Refs.ShiftRelative(s.Formula, byRows ? i - from : 0, byRows ? 0 : i - from, Ws.MaxRow, Ws.MaxCol);
                        try { Ws.SetFormulaRaw(Ws.GetOrCreateCell(r, c), f); } catch (Exception) { s.WriteValue(Ws, r, c); }
                    }
                    else s.WriteValue(Ws, r, c);
                    var cell = Ws.GetCell(r, c);
                    if (cell != null) cell.CellStyle = s.Style;
                }
            }
            Book.Changed();
        }

        private static int CompareValues(object a, object b, bool textAsNumbers, StringComparer cmp)
        {
            int Rank(object v) => v is double ? 0 : v is string ? 1 : v is bool ? 2 : 3;
            if (textAsNumbers)
            {
                if (a is string sa && double.TryParse(sa, NumberStyles.Float, CultureInfo.CurrentCulture, out var da)) a = da;
                if (b is string sb && double.TryParse(sb, NumberStyles.Float, CultureInfo.CurrentCulture, out var db)) b = db;
            }
            int ra = Rank(a), rb = Rank(b);
            if (ra != rb) return ra.CompareTo(rb);
            if (a is double x && b is double y) return x.CompareTo(y);
            if (a is string s1 && b is string s2) return cmp.Compare(s1, s2);
            if (a is bool b1 && b is bool b2) return b1.CompareTo(b2);
            return 0;
        }
    }
}
