// Stands in for SpreadsheetGear: copies sheets and workbooks between NPOI workbooks (xls and xlsx).
using System;
using System.Linq;
using NPOI.SS.UserModel;
using NPOI.SS.Util;

namespace SpreadsheetGear.NpoiBacked
{
    internal static class Converter
    {
        public static void CopyWorkbook(Workbook src, Workbook dst)
        {
            var pairs = src.SheetList.Select(s => (s, d: dst.AddSheet(dst.SheetList.Count, s.Name))).ToList();
            CopyNames(src, dst);
            foreach (var (s, d) in pairs)
            {
                CopySheet(s, d);
                var state = src.Npoi.IsSheetVeryHidden(s.Index) ? SheetState.VeryHidden : src.Npoi.IsSheetHidden(s.Index) ? SheetState.Hidden : SheetState.Visible;
                if (state != SheetState.Visible) dst.Npoi.SetSheetHidden(d.Index, state);
            }
            for (int i = 0; i < src.Npoi.NumberOfSheets; i++)
            {
                string area = src.Npoi.GetPrintArea(i);
                if (!string.IsNullOrEmpty(area)) try { dst.Npoi.SetPrintArea(i, area.Contains("!") ? area.Substring(area.LastIndexOf('!') + 1) : area); } catch (Exception) { }
            }
            if (src.Npoi.NumberOfSheets > 0) dst.Npoi.SetActiveSheet(Math.Min(src.Npoi.ActiveSheetIndex, dst.Npoi.NumberOfSheets - 1));
        }

        // Names come before the cells, so that formulas that use them find them.
        private static void CopyNames(Workbook src, Workbook dst)
        {
            foreach (var n in src.Npoi.GetAllNames())
            {
                if (n.IsFunctionName || n.NameName.StartsWith("_xlnm.", StringComparison.Ordinal)) continue;
                try
                {
                    var nn = dst.Npoi.CreateName();
                    if (n.SheetIndex >= 0) nn.SheetIndex = n.SheetIndex;
                    nn.NameName = n.NameName;
                    nn.RefersToFormula = n.RefersToFormula;
                }
                catch (Exception) { }
            }
        }

        public static void CopySheet(Worksheet s, Worksheet d)
        {
            var ss = s.Npoi;
            var ds = d.Npoi;
            int lastCol = Math.Min(d.MaxCol, Math.Max(s.LastCol, 0));
            ds.DefaultRowHeight = ss.DefaultRowHeight;
            for (int c = 0; c <= Math.Min(d.MaxCol, Math.Max(lastCol, 255)) && c <= s.MaxCol; c++)
            {
                int w = (int)ss.GetColumnWidth(c);
                if (w != (int)(ss.DefaultColumnWidth * 256)) ds.SetColumnWidth(c, Math.Min(w, 255 * 256));
                if (ss.IsColumnHidden(c)) ds.SetColumnHidden(c, true);
                var cs = ss.GetColumnStyle(c);
                if (cs != null) ds.SetDefaultColumnStyle(c, d.Book.Styles.StyleFor(s.Book.Styles.Spec(cs)));
                int level = ss.GetColumnOutlineLevel(c);
                for (int i = 0; i < level; i++) ds.GroupColumn(c, c);
            }
            foreach (IRow row in ss)
            {
                if (row.RowNum > d.MaxRow) break;
                var dr = ds.CreateRow(row.RowNum);
                if (row.Height != ss.DefaultRowHeight) dr.Height = row.Height;
                if (row.ZeroHeight) dr.ZeroHeight = true;
                if (row.IsFormatted && row.RowStyle != null) dr.RowStyle = d.Book.Styles.StyleFor(s.Book.Styles.Spec(row.RowStyle));
                foreach (var cell in row.Cells)
                {
                    if (cell.ColumnIndex > d.MaxCol) continue;
                    var dc = dr.CreateCell(cell.ColumnIndex);
                    dc.CellStyle = d.Book.Styles.StyleFor(s.Book.Styles.Spec(cell.CellStyle));
                    switch (cell.CellType)
                    {
                        case CellType.Formula:
                            try
                            {
                                d.SetFormulaRaw(dc, cell.CellFormula);
                                switch (cell.CachedFormulaResultType)
                                {
                                    case CellType.Numeric: dc.SetCellValue(cell.NumericCellValue); break;
                                    case CellType.String: dc.SetCellValue(cell.StringCellValue); break;
                                    case CellType.Boolean: dc.SetCellValue(cell.BooleanCellValue); break;
                                }
                            }
                            catch (Exception)
                            {
                                new CellSnapshot { Value = s.ValueOf(cell) }.WriteValue(d, dc.RowIndex, dc.ColumnIndex);
                            }
                            break;
                        case CellType.Numeric: dc.SetCellValue(cell.NumericCellValue); break;
                        case CellType.String: dc.SetCellValue(cell.StringCellValue); break;
                        case CellType.Boolean: dc.SetCellValue(cell.BooleanCellValue); break;
                        case CellType.Error: dc.SetCellErrorValue(cell.ErrorCellValue); break;
                    }
                    var comment = cell.CellComment;
                    if (comment != null)
                    {
                        // Only the comment's plain text reaches the copy, so its author and text
                        // formatting are lost, and a comment that fails to add is skipped.
                        // SpreadsheetGear keeps a comment's author and formatting when it copies
                        // or saves a workbook.
                        try { new CellRange(d, dc.RowIndex, dc.ColumnIndex, dc.RowIndex, dc.ColumnIndex).AddComment(comment.String?.String); } catch (Exception) { }
                    }
                }
                int lvl = row.OutlineLevel;
                for (int i = 0; i < lvl; i++) ds.GroupRow(row.RowNum, row.RowNum);
            }
            foreach (var m in ss.MergedRegions)
                if (m.LastRow <= d.MaxRow && m.LastColumn <= d.MaxCol) ds.AddMergedRegion(new CellRangeAddress(m.FirstRow, m.LastRow, m.FirstColumn, m.LastColumn));
            var pane = ss.PaneInformation;
            if (pane != null && pane.IsFreezePane()) ds.CreateFreezePane(pane.VerticalSplitPosition, pane.HorizontalSplitPosition);
            ds.DisplayGridlines = ss.DisplayGridlines;
            ds.DisplayZeros = ss.DisplayZeros;
            ds.DisplayRowColHeadings = ss.DisplayRowColHeadings;
            ds.RowSumsBelow = ss.RowSumsBelow;
            ds.RowSumsRight = ss.RowSumsRight;
            ds.PrintSetup.Landscape = ss.PrintSetup.Landscape;
            ds.PrintSetup.PaperSize = ss.PrintSetup.PaperSize;
            ds.FitToPage = ss.FitToPage;
            // A protected sheet is protected again with an empty password, so the source sheet's
            // password does not carry over. SpreadsheetGear keeps a sheet's protection password
            // when it saves or copies a workbook.
            if (ss.Protect) ds.ProtectSheet("");
        }
    }
}
