// Stands in for SpreadsheetGear: a rectangular range of cells on a worksheet (rows and columns 0-based).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using NPOI.SS.UserModel;
using NPOI.SS.Util;

namespace SpreadsheetGear.NpoiBacked
{
    public partial class CellRange : IRange
    {
        internal readonly Worksheet Ws;
        internal readonly int R1, C1, R2, C2;

        internal CellRange(Worksheet ws, int r1, int c1, int r2, int c2)
        {
            Ws = ws;
            R1 = Math.Max(0, Math.Min(r1, r2)); R2 = Math.Min(ws.MaxRow, Math.Max(r1, r2));
            C1 = Math.Max(0, Math.Min(c1, c2)); C2 = Math.Min(ws.MaxCol, Math.Max(c1, c2));
        }

        private Workbook Book => Ws.Book;
        internal bool IsWholeColumns => R1 == 0 && R2 >= Ws.MaxRow;
        internal bool IsWholeRows => C1 == 0 && C2 >= Ws.MaxCol;

        // The part of this range that holds cells (whole rows and columns are cut to the sheet's used extent).
        internal bool Clip(out int r1, out int c1, out int r2, out int c2)
        {
            r1 = R1; c1 = C1; r2 = R2; c2 = C2;
            if (IsWholeColumns) r2 = Math.Min(r2, Ws.LastRow);
            if (IsWholeRows) c2 = Math.Min(c2, Ws.LastCol);
            return r2 >= r1 && c2 >= c1;
        }

        internal IEnumerable<ICell> ExistingCells()
        {
            if (!Clip(out int r1, out int c1, out int r2, out int c2)) yield break;
            for (int r = r1; r <= r2; r++)
            {
                var row = Ws.Npoi.GetRow(r);
                if (row == null) continue;
                foreach (var cell in row.Cells.ToList())
                    if (cell.ColumnIndex >= c1 && cell.ColumnIndex <= c2) yield return cell;
            }
        }

        private ICell First => Ws.GetCell(R1, C1);

        // ---- addressing ----
        public IRange this[int row, int column] => new CellRange(Ws, R1 + row, C1 + column, R1 + row, C1 + column);
        public IRange this[int row1, int column1, int row2, int column2] => new CellRange(Ws, R1 + row1, C1 + column1, R1 + row2, C1 + column2);

        /// <summary>
        /// An address with commas keeps only its first area in this stub, while SpreadsheetGear
        /// returns one range made of all the listed areas.
        /// </summary>
        public IRange this[string address]
        {
            get
            {
                string a = (address ?? "").Trim();
                if (a.Contains(",")) a = a.Split(',')[0];
                if (!Refs.TryParseArea(a, Ws.MaxRow, Ws.MaxCol, out var sheet, out var r1, out var c1, out var r2, out var c2))
                {
                    var n = new NameCollection(Book, null).Find(a);
                    return n == null ? null : new DefinedName(Book, n).RefersToRange;
                }
                var ws = sheet != null ? Book.SheetByName(sheet) ?? Ws : Ws;
                bool wholeCol = r1 == 0 && r2 >= Ws.MaxRow, wholeRow = c1 == 0 && c2 >= Ws.MaxCol;
                return new CellRange(ws, wholeCol ? r1 : R1 + r1, wholeRow ? c1 : C1 + c1, wholeCol ? r2 : R1 + r2, wholeRow ? c2 : C1 + c2);
            }
        }


        public IWorksheet Worksheet => Ws;
        public int Row => R1;
        public int Column => C1;
        public int RowCount => R2 - R1 + 1;
        public int ColumnCount => C2 - C1 + 1;
        public int CellCount => (int)Math.Min(int.MaxValue, (long)RowCount * ColumnCount);
        public IRange Cells => this;
        public IRange Range => this;
        /// <summary>
        /// Rows and Columns give back this same range, so a foreach over them yields single cells
        /// here, while in SpreadsheetGear it yields one range for each row or column.
        /// </summary>
        public IRange Rows => this;
        public IRange Columns => this;
        public IRange EntireRow => new CellRange(Ws, R1, 0, R2, Ws.MaxCol);
        public IRange EntireColumn => new CellRange(Ws, 0, C1, Ws.MaxRow, C2);

        public IEnumerator GetEnumerator()
        {
            if (!Clip(out int r1, out int c1, out int r2, out int c2)) yield break;
            for (int r = r1; r <= r2; r++)
                for (int c = c1; c <= c2; c++)
                    yield return new CellRange(Ws, r, c, r, c);
        }

        private CellRangeAddress MergedAt(int r, int c)
        {
            foreach (var m in Ws.Npoi.MergedRegions)
                if (m.IsInRange(r, c)) return m;
            return null;
        }

        public IRange MergeArea
        {
            get
            {
                var m = MergedAt(R1, C1);
                return m == null ? new CellRange(Ws, R1, C1, R1, C1) : new CellRange(Ws, m.FirstRow, m.FirstColumn, m.LastRow, m.LastColumn);
            }
        }

        public IRange EntireMergeArea
        {
            get
            {
                int r1 = R1, c1 = C1, r2 = R2, c2 = C2;
                foreach (var m in Ws.Npoi.MergedRegions)
                    if (m.FirstRow <= r2 && m.LastRow >= r1 && m.FirstColumn <= c2 && m.LastColumn >= c1)
                    {
                        r1 = Math.Min(r1, m.FirstRow); r2 = Math.Max(r2, m.LastRow);
                        c1 = Math.Min(c1, m.FirstColumn); c2 = Math.Max(c2, m.LastColumn);
                    }
                return new CellRange(Ws, r1, c1, r2, c2);
            }
        }

        public bool MergeCells
        {
            get => MergedAt(R1, C1) != null;
            set { if (value) Merge(); else UnMerge(); }
        }

        public void Merge()
        {
            UnMerge();
            if (RowCount == 1 && ColumnCount == 1) return;
            Ws.Npoi.AddMergedRegion(new CellRangeAddress(R1, R2, C1, C2));
            Book.IsModified = true;
        }

        public void UnMerge()
        {
            var regions = Ws.Npoi.MergedRegions;
            var remove = new List<int>();
            for (int i = 0; i < regions.Count; i++)
            {
                var m = regions[i];
                if (m.FirstRow <= R2 && m.LastRow >= R1 && m.FirstColumn <= C2 && m.LastColumn >= C1) remove.Add(i);
            }
            if (remove.Count > 0) Ws.Npoi.RemoveMergedRegions(remove);
            Book.IsModified = true;
        }

        public string Address => GetAddress(true, true, ReferenceStyle.A1, false, null);

        public string GetAddress(bool rowAbsolute, bool columnAbsolute, ReferenceStyle referenceStyle, bool external, IRange relativeTo)
        {
            string prefix = external ? "[" + Book.Name + "]" + Refs.QuoteSheet(Ws.Name) + "!" : "";
            if (referenceStyle == ReferenceStyle.R1C1)
            {
                int br = relativeTo?.Row ?? 0, bc = relativeTo?.Column ?? 0;
                string P(int v, int b, bool abs, string l) => abs ? l + (v + 1) : (v == b ? l : l + "[" + (v - b) + "]");
                string a = P(R1, br, rowAbsolute, "R") + P(C1, bc, columnAbsolute, "C");
                if (RowCount > 1 || ColumnCount > 1) a += ":" + P(R2, br, rowAbsolute, "R") + P(C2, bc, columnAbsolute, "C");
                return prefix + a;
            }
            if (IsWholeColumns && !IsWholeRows)
                return prefix + (columnAbsolute ? "$" : "") + Refs.ColumnName(C1) + ":" + (columnAbsolute ? "$" : "") + Refs.ColumnName(C2);
            if (IsWholeRows && !IsWholeColumns)
                return prefix + (rowAbsolute ? "$" : "") + (R1 + 1) + ":" + (rowAbsolute ? "$" : "") + (R2 + 1);
            string s = Refs.CellA1(R1, C1, rowAbsolute, columnAbsolute);
            if (RowCount > 1 || ColumnCount > 1) s += ":" + Refs.CellA1(R2, C2, rowAbsolute, columnAbsolute);
            return prefix + s;
        }

        // ---- values ----
        public object Value
        {
            get
            {
                if (RowCount == 1 && ColumnCount == 1) return Ws.ValueOf(First);
                Clip(out int r1, out int c1, out int r2, out int c2);
                int rows = RowCount, cols = ColumnCount;
                if ((long)rows * cols > 5000000) { rows = Math.Max(0, r2 - R1 + 1); cols = Math.Max(0, c2 - C1 + 1); }
                var a = new object[rows, cols];
                for (int r = 0; r < rows; r++)
                    for (int c = 0; c < cols; c++)
                        a[r, c] = Ws.ValueOf(Ws.GetCell(R1 + r, C1 + c));
                return a;
            }
            set
            {
                if (value is Array arr && arr.Rank == 2)
                {
                    int lr = arr.GetLowerBound(0), lc = arr.GetLowerBound(1);
                    int rows = arr.GetLength(0), cols = arr.GetLength(1);
                    for (int r = 0; r < RowCount; r++)
                        for (int c = 0; c < ColumnCount; c++)
                        {
                            object v = r < rows && c < cols ? arr.GetValue(lr + r, lc + c) : (rows == 1 && cols == 1 ? arr.GetValue(lr, lc) : (object)ValueError.NA);
                            Ws.SetValueAt(R1 + r, C1 + c, v);
                        }
                    return;
                }
                if (value is Array one && one.Rank == 1 && !(value is byte[]))
                {
                    for (int r = 0; r < RowCount; r++)
                        for (int c = 0; c < ColumnCount; c++)
                            Ws.SetValueAt(R1 + r, C1 + c, c < one.Length ? one.GetValue(one.GetLowerBound(0) + c) : ValueError.NA);
                    return;
                }
                if (value == null && (IsWholeColumns || IsWholeRows)) { ClearContents(); return; }
                for (int r = R1; r <= R2; r++)
                    for (int c = C1; c <= C2; c++)
                        Ws.SetValueAt(r, c, value);
            }
        }

        public string Text => Ws.TextOf(First);

        public string Formula
        {
            get => Ws.FormulaOf(First);
            set
            {
                if (RowCount == 1 && ColumnCount == 1) { Ws.Enter(R1, C1, value ?? ""); return; }
                string v = value ?? "";
                bool isFormula = v.StartsWith("=") && v.Length > 1;
                if (isFormula) v = Refs.DelocalizeFormula(v, Ws.Culture);
                for (int r = R1; r <= R2; r++)
                    for (int c = C1; c <= C2; c++)
                        Ws.Enter(r, c, isFormula ? "=" + Refs.LocalizeFormula(Refs.ShiftRelative(v.Substring(1), r - R1, c - C1, Ws.MaxRow, Ws.MaxCol), Ws.Culture) : v);
            }
        }

        public string FormulaR1C1
        {
            get
            {
                var cell = First;
                if (cell == null || cell.CellType != CellType.Formula) return Ws.FormulaOf(cell);
                return "=" + Refs.LocalizeFormula(Refs.A1ToR1C1(cell.CellFormula, R1, C1), Ws.Culture);
            }
            set
            {
                string v = value ?? "";
                for (int r = R1; r <= R2; r++)
                    for (int c = C1; c <= C2; c++)
                        Ws.Enter(r, c, v.StartsWith("=") && v.Length > 1 ? "=" + Refs.R1C1ToA1(v.Substring(1), r, c) : v);
            }
        }

        public string FormulaArray
        {
            get => Formula;
            set
            {
                string f = Refs.DelocalizeFormula((value ?? "").Trim().TrimStart('{').TrimEnd('}').TrimStart('='), Ws.Culture);
                try
                {
                    Ws.Npoi.SetArrayFormula(f, new CellRangeAddress(R1, R2, C1, C2));
                }
                catch (Exception)
                {
                    Formula = "=" + f;
                }
                Book.Changed();
            }
        }

        public bool HasFormula => First?.CellType == CellType.Formula;

        public ValueType ValueType
        {
            get
            {
                switch (Ws.ResultType(First))
                {
                    case CellType.Numeric: return ValueType.Number;
                    case CellType.String: return string.IsNullOrEmpty(First.StringCellValue) && First.CellType != CellType.Formula ? ValueType.Empty : ValueType.Text;
                    case CellType.Boolean: return ValueType.Logical;
                    case CellType.Error: return ValueType.Error;
                    default: return ValueType.Empty;
                }
            }
        }

        public void Clear()
        {
            foreach (var cell in ExistingCells()) cell.Row.RemoveCell(cell);
            UnMerge();
            Book.Changed();
        }

        public void ClearContents()
        {
            foreach (var cell in ExistingCells()) cell.SetBlank();
            Book.Changed();
        }

        public void FillDown()
        {
            if (RowCount < 2) return;
            new CellRange(Ws, R1, C1, R1, C2).Copy(new CellRange(Ws, R1 + 1, C1, R2, C2), PasteType.All, PasteOperation.None, false, false);
        }

        public void CopyFromDataTable(DataTable dataTable, Data.SetDataFlags flags)
        {
            int r = R1;
            if ((flags & Data.SetDataFlags.NoColumnHeaders) == 0)
            {
                for (int c = 0; c < dataTable.Columns.Count; c++) Ws.GetOrCreateCell(r, C1 + c).SetCellValue(dataTable.Columns[c].ColumnName);
                r++;
            }
            foreach (DataRow dr in dataTable.Rows)
            {
                for (int c = 0; c < dataTable.Columns.Count; c++)
                {
                    var v = dr[c];
                    if (v == null || v is DBNull) continue;
                    if ((flags & Data.SetDataFlags.AllText) != 0 || v is string) Ws.GetOrCreateCell(r, C1 + c).SetCellValue(Convert.ToString(v, Ws.Culture));
                    else Ws.SetValueAt(r, C1 + c, v);
                }
                r++;
            }
            Book.Changed();
        }

        public IRange Intersect(IRange other)
        {
            var o = (CellRange)other;
            if (o == null || o.Ws != Ws) return null;
            int r1 = Math.Max(R1, o.R1), r2 = Math.Min(R2, o.R2), c1 = Math.Max(C1, o.C1), c2 = Math.Min(C2, o.C2);
            return r1 <= r2 && c1 <= c2 ? new CellRange(Ws, r1, c1, r2, c2) : null;
        }

        public void Activate() => Select();

        public void Select()
        {
            Ws.Select();
            Ws.Selection = this;
            Ws.ActiveCellRange = this[0, 0];
            Book.RaiseView();
        }

        public override bool Equals(object obj) => obj is CellRange r && r.Ws == Ws && r.R1 == R1 && r.C1 == C1 && r.R2 == R2 && r.C2 == C2;
        public override int GetHashCode() => R1 * 31 + C1;
        public override string ToString() => Address;
    }
}
