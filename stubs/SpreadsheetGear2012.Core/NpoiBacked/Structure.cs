// Stands in for SpreadsheetGear: inserting and deleting rows and columns (NPOI shifts cells, formulas, names and merges).
using System;
using System.Collections.Generic;
using System.Linq;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;

namespace SpreadsheetGear.NpoiBacked
{
    internal static class Structure
    {
        private static void DropMerges(Worksheet ws, Func<NPOI.SS.Util.CellRangeAddress, bool> inside)
        {
            var regions = ws.Npoi.MergedRegions;
            var drop = new List<int>();
            for (int i = 0; i < regions.Count; i++) if (inside(regions[i])) drop.Add(i);
            if (drop.Count > 0) ws.Npoi.RemoveMergedRegions(drop);
        }

        public static void InsertRows(Worksheet ws, int r, int n)
        {
            int last = ws.LastRow;
            if (r <= last) ws.Npoi.ShiftRows(r, last, n, true, false);
            // inserted rows take the formats of the row above
            var above = r > 0 ? ws.Npoi.GetRow(r - 1) : null;
            if (above != null)
                for (int i = r; i < r + n; i++)
                {
                    var row = ws.Npoi.GetRow(i) ?? ws.Npoi.CreateRow(i);
                    if (above.IsFormatted) row.RowStyle = above.RowStyle;
                    foreach (var cell in above.Cells)
                        if (cell.CellStyle != null && cell.CellStyle.Index != 0) (row.GetCell(cell.ColumnIndex) ?? row.CreateCell(cell.ColumnIndex)).CellStyle = cell.CellStyle;
                }
            ws.Book.Stale();
        }

        public static void DeleteRows(Worksheet ws, int r, int n)
        {
            int last = ws.LastRow;
            for (int i = r; i < r + n && i <= last; i++)
            {
                var row = ws.Npoi.GetRow(i);
                if (row != null) ws.Npoi.RemoveRow(row);
            }
            DropMerges(ws, m => m.FirstRow >= r && m.LastRow < r + n);
            if (r + n <= last) ws.Npoi.ShiftRows(r + n, last, -n, true, false);
            ws.Book.Stale();
        }

        // Column widths, hidden flags and formats move with their columns.
        private static Action ShiftColumnLooks(Worksheet ws, int from, int n, int last)
        {
            int end = Math.Min(ws.MaxCol, Math.Max(last, 255) + Math.Abs(n));
            var looks = new List<(double width, bool hidden, ICellStyle style)>();
            for (int c = from; c <= end; c++) looks.Add((ws.Npoi.GetColumnWidth(c), ws.Npoi.IsColumnHidden(c), ws.Npoi.GetColumnStyle(c)));
            double standard = ws.Npoi.DefaultColumnWidth * 256;
            return () =>
            {
            for (int c = from; c <= end; c++)
            {
                int src = c - n - from;
                var look = src >= 0 && src < looks.Count ? looks[src] : (standard, false, null);
                ws.Npoi.SetColumnWidth(c, Math.Max(0, Math.Min(255 * 256, look.Item1 < 0 ? standard : look.Item1)));
                ws.Npoi.SetColumnHidden(c, look.Item2);
                if (look.Item3 != null) ws.Npoi.SetDefaultColumnStyle(c, look.Item3);
            }
            };
        }

        public static void InsertColumns(Worksheet ws, int c, int n)
        {
            int last = ws.LastCol;
            var looks = ShiftColumnLooks(ws, c, n, last);
            if (c <= last)
            {
                if (ws.Npoi is XSSFSheet x) x.ShiftColumns(c, last, n);
                else MoveBlock(ws, 0, c, ws.LastRow, last, 0, n);
            }
            looks();
            ws.Book.Stale();
        }

        public static void DeleteColumns(Worksheet ws, int c, int n)
        {
            int last = ws.LastCol;
            var looks = ShiftColumnLooks(ws, c, -n, last);
            foreach (IRow row in ws.Npoi)
                foreach (var cell in row.Cells.Where(x => x.ColumnIndex >= c && x.ColumnIndex < c + n).ToList())
                    row.RemoveCell(cell);
            DropMerges(ws, m => m.FirstColumn >= c && m.LastColumn < c + n);
            if (c + n <= last)
            {
                if (ws.Npoi is XSSFSheet x) x.ShiftColumns(c + n, last, -n);
                else MoveBlock(ws, 0, c + n, ws.LastRow, last, 0, -n);
            }
            looks();
            ws.Book.Stale();
        }

        // Moves the cells of a block (values, formulas as written, formats) by an offset.
        public static void MoveBlock(Worksheet ws, int r1, int c1, int r2, int c2, int dr, int dc)
        {
            if (r2 < r1 || c2 < c1) return;
            var moved = new List<(int r, int c, CellSnapshot s)>();
            foreach (IRow row in ws.Npoi)
            {
                if (row.RowNum < r1 || row.RowNum > r2) continue;
                foreach (var cell in row.Cells.Where(x => x.ColumnIndex >= c1 && x.ColumnIndex <= c2).ToList())
                {
                    moved.Add((cell.RowIndex, cell.ColumnIndex, CellSnapshot.Take(ws, cell.RowIndex, cell.ColumnIndex)));
                }
            }
            foreach (var m in moved)
            {
                var cell = ws.GetCell(m.r, m.c);
                if (cell != null) cell.Row.RemoveCell(cell);
            }
            foreach (var m in moved)
            {
                int r = m.r + dr, c = m.c + dc;
                if (r < 0 || c < 0 || r > ws.MaxRow || c > ws.MaxCol) continue;
                var cell = ws.GetOrCreateCell(r, c);
                cell.CellStyle = m.s.Style;
                if (m.s.Formula != null)
                {
                    try { ws.SetFormulaRaw(cell, m.s.Formula); } catch (Exception) { m.s.WriteValue(ws, r, c); }
                }
                else m.s.WriteValue(ws, r, c);
            }
            ws.Book.Stale();
        }
    }
}
