// Stands in for SpreadsheetGear: cell formats kept as NPOI cell styles, shared and reused by their content.
using System;
using System.Collections.Generic;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;

namespace SpreadsheetGear.NpoiBacked
{
    using IWorkbook = NPOI.SS.UserModel.IWorkbook;
    using IFont = NPOI.SS.UserModel.IFont;

    // Everything a cell format holds, with colors as ARGB (null = automatic). Borders: left, right, top, bottom, diagonal.
    internal sealed class StyleSpec
    {
        public string Format = "General";
        public int HAlign, VAlign = 2, Rotation, Indent, Pattern, Underline, TypeOffset;
        public bool Wrap, Shrink, Locked = true, FormulaHidden, Bold, Italic, Strike;
        public int? FillColor, PatternColor, FontColor;
        public string FontName = "Calibri";
        public double FontSize = 11;
        public int[] Border = new int[5];
        public int?[] BorderColor = new int?[5];
        public int DiagonalKind;

        public StyleSpec Clone()
        {
            var c = (StyleSpec)MemberwiseClone();
            c.Border = (int[])Border.Clone();
            c.BorderColor = (int?[])BorderColor.Clone();
            return c;
        }

        public string FontKey() => string.Join("|", FontName, FontSize, Bold, Italic, Strike, Underline, TypeOffset, FontColor);

        public string Key() => string.Join("|", Format, HAlign, VAlign, Rotation, Indent, Pattern, Wrap, Shrink, Locked, FormulaHidden, FillColor, PatternColor, FontKey(),
            string.Join(",", Border), string.Join(",", BorderColor), DiagonalKind);
    }

    internal sealed class Styles
    {
        private readonly Workbook book;
        private readonly Dictionary<short, StyleSpec> specs = new Dictionary<short, StyleSpec>();
        private readonly Dictionary<string, short> byKey = new Dictionary<string, short>();
        private readonly Dictionary<string, IFont> fonts = new Dictionary<string, IFont>();
        private readonly Dictionary<string, short> changes = new Dictionary<string, short>();

        public Styles(Workbook book)
        {
            this.book = book;
        }

        private IWorkbook Wb => book.Npoi;

        public StyleSpec Spec(ICellStyle st)
        {
            if (st == null) st = Wb.GetCellStyleAt(0);
            if (specs.TryGetValue(st.Index, out var s)) return s;
            s = Read(st);
            specs[st.Index] = s;
            byKey[s.Key()] = st.Index;
            return s;
        }

        public ICellStyle StyleFor(StyleSpec s)
        {
            string key = s.Key();
            if (byKey.TryGetValue(key, out var idx)) return Wb.GetCellStyleAt(idx);
            var st = Create(s);
            specs[st.Index] = s.Clone();
            byKey[key] = st.Index;
            return st;
        }

        // The style that results from applying a named change to a style; cached so that a change over many cells is cheap.
        public ICellStyle Changed(ICellStyle st, string changeKey, Action<StyleSpec> change)
        {
            if (st == null) st = Wb.GetCellStyleAt(0);
            string k = st.Index + "#" + changeKey;
            if (changes.TryGetValue(k, out var idx)) return Wb.GetCellStyleAt(idx);
            var s = Spec(st).Clone();
            change(s);
            var result = StyleFor(s);
            changes[k] = result.Index;
            return result;
        }

        private int? ReadColor(short index, XSSFColor x)
        {
            if (Wb is XSSFWorkbook)
            {
                if (x == null || x.IsAuto) return null;
                byte[] rgb = null;
                try { rgb = x.GetRgbWithTint() ?? x.RGB; } catch (Exception) { rgb = x.RGB; }
                if (rgb == null || rgb.Length < 3) return null;
                int o = rgb.Length == 4 ? 1 : 0;
                return unchecked((int)0xFF000000) | rgb[o] << 16 | rgb[o + 1] << 8 | rgb[o + 2];
            }
            if (index == 64 || index == 0x7FFF || index == 65) return null;
            var c = ((HSSFWorkbook)Wb).GetCustomPalette().GetColor(index);
            if (c == null) return null;
            var t = c.GetTriplet();
            return unchecked((int)0xFF000000) | t[0] << 16 | t[1] << 8 | t[2];
        }

        private StyleSpec Read(ICellStyle st)
        {
            var s = new StyleSpec();
            s.Format = st.GetDataFormatString() ?? "General";
            s.HAlign = (int)st.Alignment;
            s.VAlign = (int)st.VerticalAlignment;
            s.Wrap = st.WrapText;
            s.Shrink = st.ShrinkToFit;
            s.Locked = st.IsLocked;
            s.FormulaHidden = st.IsHidden;
            s.Rotation = st.Rotation;
            s.Indent = st.Indention;
            // a <patternFill/> without patternType (as other tools than NPOI write it) is no fill; NPOI throws on it
            try { s.Pattern = (int)st.FillPattern; } catch (InvalidOperationException) { s.Pattern = 0; }
            var xs = st as XSSFCellStyle;
            s.FillColor = ReadColor(st.FillForegroundColor, xs?.FillForegroundXSSFColor);
            s.PatternColor = ReadColor(st.FillBackgroundColor, xs?.FillBackgroundXSSFColor);
            s.Border[0] = (int)st.BorderLeft; s.BorderColor[0] = ReadColor(st.LeftBorderColor, xs?.LeftBorderXSSFColor);
            s.Border[1] = (int)st.BorderRight; s.BorderColor[1] = ReadColor(st.RightBorderColor, xs?.RightBorderXSSFColor);
            s.Border[2] = (int)st.BorderTop; s.BorderColor[2] = ReadColor(st.TopBorderColor, xs?.TopBorderXSSFColor);
            s.Border[3] = (int)st.BorderBottom; s.BorderColor[3] = ReadColor(st.BottomBorderColor, xs?.BottomBorderXSSFColor);
            s.Border[4] = (int)st.BorderDiagonalLineStyle; s.BorderColor[4] = ReadColor(st.BorderDiagonalColor, xs?.DiagonalBorderXSSFColor);
            s.DiagonalKind = (int)st.BorderDiagonal;
            var f = st.GetFont(Wb);
            s.FontName = f.FontName;
            s.FontSize = f.FontHeightInPoints;
            s.Bold = f.IsBold;
            s.Italic = f.IsItalic;
            s.Strike = f.IsStrikeout;
            s.Underline = (int)f.Underline;
            s.TypeOffset = (int)f.TypeOffset;
            s.FontColor = f is XSSFFont xf ? ReadColor(0, xf.GetXSSFColor()) : ReadColor(f.Color, null);
            return s;
        }

        private short PaletteIndex(int argb)
        {
            var palette = ((HSSFWorkbook)Wb).GetCustomPalette();
            byte r = (byte)(argb >> 16), g = (byte)(argb >> 8), b = (byte)argb;
            var c = palette.FindColor(r, g, b) ?? palette.FindSimilarColor(r, g, b);
            return c.Indexed;
        }

        // Excel's ColorIndex 1-56 are the palette's entries 8-63: the workbook's own palette in an xls, the default one in an xlsx.
        internal int? ColorOfIndex(int colorIndex)
        {
            byte[] t = Wb is HSSFWorkbook h ? h.GetCustomPalette().GetColor((short)(colorIndex + 7))?.GetTriplet()
                : NPOI.HSSF.Util.HSSFColor.GetIndexHash().TryGetValue(colorIndex + 7, out var hc) ? hc.GetTriplet() : null;
            return t == null ? (int?)null : unchecked((int)0xFF000000) | t[0] << 16 | t[1] << 8 | t[2];
        }

        // The palette entry nearest to a colour.
        internal int IndexOfColor(int argb)
        {
            int best = 1;
            long bestDistance = long.MaxValue;
            for (int i = 1; i <= 56; i++)
            {
                var c = ColorOfIndex(i);
                if (c == null) continue;
                long dr = (argb >> 16 & 255) - (c.Value >> 16 & 255), dg = (argb >> 8 & 255) - (c.Value >> 8 & 255), db = (argb & 255) - (c.Value & 255);
                long d = dr * dr + dg * dg + db * db;
                if (d < bestDistance) { bestDistance = d; best = i; }
            }
            return best;
        }

        private static XSSFColor X(int argb) => new XSSFColor(new[] { (byte)(argb >> 16), (byte)(argb >> 8), (byte)argb });

        private ICellStyle Create(StyleSpec s)
        {
            var st = Wb.CreateCellStyle();
            st.DataFormat = Wb.CreateDataFormat().GetFormat(string.IsNullOrEmpty(s.Format) ? "General" : s.Format);
            st.Alignment = (HorizontalAlignment)s.HAlign;
            st.VerticalAlignment = (VerticalAlignment)s.VAlign;
            st.WrapText = s.Wrap;
            st.ShrinkToFit = s.Shrink;
            st.IsLocked = s.Locked;
            st.IsHidden = s.FormulaHidden;
            st.Rotation = (short)s.Rotation;
            st.Indention = (short)s.Indent;
            st.FillPattern = (FillPattern)s.Pattern;
            var xs = st as XSSFCellStyle;
            if (xs != null)
            {
                if (s.FillColor.HasValue) xs.SetFillForegroundColor(X(s.FillColor.Value));
                if (s.PatternColor.HasValue) xs.SetFillBackgroundColor(X(s.PatternColor.Value));
            }
            else
            {
                if (s.FillColor.HasValue) st.FillForegroundColor = PaletteIndex(s.FillColor.Value);
                if (s.PatternColor.HasValue) st.FillBackgroundColor = PaletteIndex(s.PatternColor.Value);
            }
            st.BorderLeft = (BorderStyle)s.Border[0];
            st.BorderRight = (BorderStyle)s.Border[1];
            st.BorderTop = (BorderStyle)s.Border[2];
            st.BorderBottom = (BorderStyle)s.Border[3];
            st.BorderDiagonalLineStyle = (BorderStyle)s.Border[4];
            st.BorderDiagonal = (BorderDiagonal)s.DiagonalKind;
            for (int i = 0; i < 5; i++)
            {
                if (!s.BorderColor[i].HasValue) continue;
                int argb = s.BorderColor[i].Value;
                if (xs != null)
                {
                    var c = X(argb);
                    if (i == 0) xs.SetLeftBorderColor(c); else if (i == 1) xs.SetRightBorderColor(c); else if (i == 2) xs.SetTopBorderColor(c); else if (i == 3) xs.SetBottomBorderColor(c); else xs.SetDiagonalBorderColor(c);
                }
                else
                {
                    short p = PaletteIndex(argb);
                    if (i == 0) st.LeftBorderColor = p; else if (i == 1) st.RightBorderColor = p; else if (i == 2) st.TopBorderColor = p; else if (i == 3) st.BottomBorderColor = p; else st.BorderDiagonalColor = p;
                }
            }
            st.SetFont(Font(s));
            return st;
        }

        private IFont Font(StyleSpec s)
        {
            string key = s.FontKey();
            if (fonts.TryGetValue(key, out var f)) return f;
            f = Wb.CreateFont();
            f.FontName = s.FontName;
            f.FontHeightInPoints = s.FontSize;
            f.IsBold = s.Bold;
            f.IsItalic = s.Italic;
            f.IsStrikeout = s.Strike;
            f.Underline = (FontUnderlineType)s.Underline;
            f.TypeOffset = (FontSuperScript)s.TypeOffset;
            if (s.FontColor.HasValue)
            {
                if (f is XSSFFont xf) xf.SetColor(X(s.FontColor.Value));
                else f.Color = PaletteIndex(s.FontColor.Value);
            }
            fonts[key] = f;
            return f;
        }
    }
}
