// Stands in for SpreadsheetGear.Drawing.Printing: prints the used range of a worksheet, paged down then across,
// cell texts and grid as WorkbookView paints them (sizes in hundredths of an inch, the view's pixels taken at 96 dpi).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;

namespace SpreadsheetGear.Drawing.Printing
{
    public enum PrintWhat { Sheet = 0 }

    public class WorkbookPrintDocument : PrintDocument
    {
        private readonly IWorksheet sheet;
        private List<(int row, int rowCount, int column, int columnCount)> pages;
        private int next;

        public WorkbookPrintDocument(ISheet sheet, PrintWhat printWhat)
        {
            this.sheet = (IWorksheet)sheet;
        }

        private float ColumnSize(int c)
        {
            var col = sheet.Cells[0, c].EntireColumn;
            return col.Hidden || col.ColumnWidth == 0 ? 0 : (float)((col.ColumnWidth * 7 + 5) * 100 / 96);
        }

        private float RowSize(int r)
        {
            var row = sheet.Cells[r, 0];
            return row.EntireRow.Hidden ? 0 : (float)(row.RowHeight * 100 / 72);
        }

        // Cuts first..first+count-1 into bands that fit in room (a band holds one line at least).
        private static List<(int first, int count)> Bands(int first, int count, float room, Func<int, float> size)
        {
            var bands = new List<(int, int)>();
            int start = first;
            float used = 0;
            for (int i = first; i < first + count; i++)
            {
                float s = size(i);
                if (i > start && used + s > room) { bands.Add((start, i - start)); start = i; used = 0; }
                used += s;
            }
            bands.Add((start, first + count - start));
            return bands;
        }

        protected override void OnBeginPrint(PrintEventArgs e)
        {
            base.OnBeginPrint(e);
            pages = null;
            next = 0;
        }

        protected override void OnPrintPage(PrintPageEventArgs e)
        {
            base.OnPrintPage(e);
            var bounds = e.MarginBounds;
            if (pages == null)
            {
                var used = sheet.UsedRange;
                pages = new List<(int, int, int, int)>();
                foreach (var across in Bands(used.Column, used.ColumnCount, bounds.Width, ColumnSize))
                    foreach (var down in Bands(used.Row, used.RowCount, bounds.Height, RowSize))
                        pages.Add((down.first, down.count, across.first, across.count));
            }
            var page = pages[next++];
            var g = e.Graphics;
            // A printer's page (drawing into images hands no page settings) in points, scaled to hundredths of an inch:
            // Mono places and sizes printed text in points whatever the page unit, so text and cells meet. Fonts are
            // sized in world units, hundredths of an inch.
            if (e.PageSettings != null && g.PageUnit == GraphicsUnit.Display)
            {
                g.PageUnit = GraphicsUnit.Point;
                g.ScaleTransform(0.72f, 0.72f);
            }
            using (var gridPen = new Pen(System.Drawing.Color.FromArgb(218, 220, 221)))
            using (var sf = new StringFormat(StringFormatFlags.NoWrap) { Trimming = StringTrimming.None })
            {
                float y = bounds.Top;
                for (int r = page.row; r < page.row + page.rowCount; r++)
                {
                    float height = RowSize(r), x = bounds.Left;
                    if (height <= 0) continue;
                    for (int c = page.column; c < page.column + page.columnCount; c++)
                    {
                        float width = ColumnSize(c);
                        if (width <= 0) continue;
                        var rect = new RectangleF(x, y, width, height);
                        x += width;
                        var cell = sheet.Cells[r, c];
                        var fill = cell.Interior.Color;
                        if (fill.A != 0) using (var b = new SolidBrush(System.Drawing.Color.FromArgb(fill.ToArgb()))) g.FillRectangle(b, rect);
                        g.DrawRectangle(gridPen, rect.X, rect.Y, rect.Width, rect.Height);
                        string text = cell.Text;
                        if (string.IsNullOrEmpty(text)) continue;
                        var f = cell.Font;
                        var style = (f.Bold ? FontStyle.Bold : 0) | (f.Italic ? FontStyle.Italic : 0) | (f.Underline != UnderlineStyle.None ? FontStyle.Underline : 0) | (f.Strikethrough ? FontStyle.Strikeout : 0);
                        using (var font = new Font(f.Name ?? "Arial", (float)Math.Max(1, f.Size) * 100 / 72, style, GraphicsUnit.World))
                        using (var brush = new SolidBrush(System.Drawing.Color.FromArgb(f.Color.ToArgb() | unchecked((int)0xFF000000))))
                        {
                            var h = cell.HorizontalAlignment;
                            var v = cell.VerticalAlignment;
                            sf.LineAlignment = v == VAlign.Top ? StringAlignment.Near : v == VAlign.Center ? StringAlignment.Center : StringAlignment.Far;
                            // unclipped: Mono's printer Graphics clips text to a wrongly sized box, or drops it
                            sf.FormatFlags = (cell.WrapText ? 0 : StringFormatFlags.NoWrap) | StringFormatFlags.NoClip;
                            sf.Alignment = h == HAlign.Center || h == HAlign.CenterAcrossSelection ? StringAlignment.Center : h == HAlign.Right || h == HAlign.General && cell.Value is double ? StringAlignment.Far : StringAlignment.Near;
                            g.DrawString(text, font, brush, rect, sf);
                        }
                    }
                    y += height;
                }
            }
            e.HasMorePages = next < pages.Count;
        }
    }
}
