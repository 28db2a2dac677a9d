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

        public static void InsertColumns(Worksheet ws, int c, int n)
        {
            int last = ws.LastCol;
            if (c <= last)
            {
                if (ws.Npoi is XSSFSheet x) x.ShiftColumns(c, last, n);
                else MoveBlock(ws, 0, c, ws.LastRow, last, 0, n);
            }
            ws.Book.Stale();
        }

        public static void DeleteColumns(Worksheet ws, int c, int n)
        {
            int last = ws.LastCol;
            foreach (IRow row in ws.Npoi)
                foreach (var cell in row.Cells.Where(x => x.ColumnIndex >= c && x.ColumnIndex < c + n).ToList())
                    row.RemoveCell(cell);
            DropMerges(ws, m => m.FirstColumn >= c && m.LastColumn < c + n);
            if (c + n <= last)
            {
                if (ws.Npoi is XSSFSheet x) x.ShiftColumns(c + n, last, -n);
                else MoveBlock(ws, 0, c + n, ws.LastRow, last, 0, -n);
            }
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
