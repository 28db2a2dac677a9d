// Stands in for SpreadsheetGear: the formats of a range (number format, font, fill, borders, alignment), rows and columns, comments.
using System;
using System.Linq;
using NPOI.SS.UserModel;

namespace SpreadsheetGear.NpoiBacked
{
    public partial class CellRange
    {
        internal StyleSpec Spec => Ws.SpecAt(R1, C1);

        internal void Apply(string key, Action<StyleSpec> change) => Ws.ApplyStyle(R1, C1, R2, C2, key, change);

        // True when the cells of an area (the used part of whole rows or columns) hold one value of a format property.
        internal bool Defined<T>(Func<StyleSpec, T> get) => Defined(R1, C1, R2, C2, get);

        internal bool Defined<T>(int r1, int c1, int r2, int c2, Func<StyleSpec, T> get)
        {
            T first = get(Ws.SpecAt(r1, c1));
            if (IsWholeColumns) r2 = Math.Min(r2, Math.Max(r1, Ws.LastRow + 1));
            if (IsWholeRows) c2 = Math.Min(c2, Math.Max(c1, Ws.LastCol + 1));
            for (int r = r1; r <= r2; r++)
                for (int c = c1; c <= c2; c++)
                    if (!Equals(get(Ws.SpecAt(r, c)), first)) return false;
            return true;
        }

        public string NumberFormat
        {
            get => Refs.LocalizeFormat(Spec.Format, Ws.Culture);
            set
            {
                string f = Refs.DelocalizeFormat(string.IsNullOrEmpty(value) ? "General" : value, Ws.Culture);
                Apply("fmt=" + f, s => s.Format = f);
            }
        }

        public NumberFormatType NumberFormatType
        {
            get
            {
                string f = Spec.Format ?? "General";
                if (f == "@") return NumberFormatType.Text;
                if (f == "General") return NumberFormatType.General;
                if (DateUtil.IsADateFormat(Ws.StyleAt(R1, C1).DataFormat, f))
                {
                    string t = System.Text.RegularExpressions.Regex.Replace(f, "\"[^\"]*\"|\\[[^\\]]*\\]", "").ToLowerInvariant();
                    bool date = t.IndexOfAny(new[] { 'd', 'y' }) >= 0 || t.Contains("mmm");
                    bool time = t.IndexOfAny(new[] { 'h', 's' }) >= 0;
                    return date && time ? NumberFormatType.DateTime : time ? NumberFormatType.Time : NumberFormatType.Date;
                }
                if (f.Contains("%")) return NumberFormatType.Percent;
                if (f.Contains("E+") || f.Contains("E-")) return NumberFormatType.Scientific;
                if (f.Contains("?/")) return NumberFormatType.Fraction;
                if (f.IndexOfAny(new[] { '$', '€', '£', '¥' }) >= 0) return NumberFormatType.Currency;
                return NumberFormatType.Number;
            }
        }

        public IFont Font => new FontView(this);
        public IInterior Interior => new InteriorView(this);
        public IBorders Borders => new BordersView(this);

        public HAlign HorizontalAlignment { get => (HAlign)Spec.HAlign; set => Apply("ha=" + value, s => s.HAlign = (int)value); }
        public bool HorizontalAlignmentDefined => Defined(s => s.HAlign);
        public VAlign VerticalAlignment { get => (VAlign)Spec.VAlign; set => Apply("va=" + value, s => s.VAlign = (int)value); }
        public bool VerticalAlignmentDefined => Defined(s => s.VAlign);
        public bool WrapText { get => Spec.Wrap; set => Apply("wrap=" + value, s => s.Wrap = value); }
        public bool WrapTextDefined => Defined(s => s.Wrap);
        public bool ShrinkToFit { get => Spec.Shrink; set => Apply("shrink=" + value, s => s.Shrink = value); }
        public int Orientation { get => Spec.Rotation; set => Apply("rot=" + value, s => s.Rotation = value); }
        public bool OrientationDefined => Defined(s => s.Rotation);
        public bool Locked { get => Spec.Locked; set => Apply("lock=" + value, s => s.Locked = value); }
        public bool LockedDefined => Defined(s => s.Locked);

        public bool Hidden
        {
            get => IsWholeColumns && !IsWholeRows ? Ws.Npoi.IsColumnHidden(C1) : (Ws.Npoi.GetRow(R1)?.ZeroHeight ?? false);
            set
            {
                if (IsWholeColumns && !IsWholeRows)
                    for (int c = C1; c <= C2; c++) Ws.Npoi.SetColumnHidden(c, value);
                else
                    for (int r = R1; r <= R2; r++)
                    {
                        var row = Ws.Npoi.GetRow(r);
                        if (row == null) { if (!value) continue; row = Ws.Npoi.CreateRow(r); }
                        row.ZeroHeight = value;
                    }
                Book.IsModified = true;
            }
        }

        public int OutlineLevel
        {
            get => 1 + (IsWholeColumns && !IsWholeRows ? Ws.Npoi.GetColumnOutlineLevel(C1) : (Ws.Npoi.GetRow(R1)?.OutlineLevel ?? 0));
            set
            {
                int level = Math.Max(0, Math.Min(7, value - 1));
                if (IsWholeColumns && !IsWholeRows)
                {
                    for (int c = C1; c <= C2; c++)
                    {
                        int cur = Ws.Npoi.GetColumnOutlineLevel(c);
                        for (; cur < level; cur++) Ws.Npoi.GroupColumn(c, c);
                        for (; cur > level; cur--) Ws.Npoi.UngroupColumn(c, c);
                    }
                }
                else
                {
                    for (int r = R1; r <= R2; r++)
                    {
                        int cur = Ws.Npoi.GetRow(r)?.OutlineLevel ?? 0;
                        if (cur == level) continue;
                        if (Ws.Npoi.GetRow(r) == null) Ws.Npoi.CreateRow(r);
                        for (; cur < level; cur++) Ws.Npoi.GroupRow(r, r);
                        for (; cur > level; cur--) Ws.Npoi.UngroupRow(r, r);
                    }
                }
                Book.IsModified = true;
            }
        }

        public double ColumnWidth
        {
            get => Ws.Npoi.GetColumnWidth(C1) / 256.0;
            set
            {
                int w = (int)Math.Max(0, Math.Min(255 * 256, Math.Round(value * 256)));
                if (IsWholeRows) { Ws.Npoi.DefaultColumnWidth = Math.Min(255, value); return; }
                for (int c = C1; c <= C2; c++) Ws.Npoi.SetColumnWidth(c, w);
                Book.IsModified = true;
            }
        }

        public double RowHeight
        {
            get => Ws.Npoi.GetRow(R1)?.HeightInPoints ?? Ws.Npoi.DefaultRowHeightInPoints;
            set
            {
                if (IsWholeColumns && !IsWholeRows) { Ws.Npoi.DefaultRowHeightInPoints = (float)value; return; }
                for (int r = R1; r <= R2; r++) (Ws.Npoi.GetRow(r) ?? Ws.Npoi.CreateRow(r)).HeightInPoints = (float)value;
                Book.IsModified = true;
            }
        }

        internal static double ColumnPoints(Worksheet ws, int c) => ws.Npoi.IsColumnHidden(c) ? 0 : ws.Npoi.GetColumnWidthInPixels(c) * 0.75;

        internal static double RowPoints(Worksheet ws, int r)
        {
            var row = ws.Npoi.GetRow(r);
            if (row == null) return ws.Npoi.DefaultRowHeightInPoints;
            return row.ZeroHeight ? 0 : row.HeightInPoints;
        }

        public double Width
        {
            // Only the first 2001 columns of the range are summed, so a wider range reports less
            // than its width. SpreadsheetGear's Width gives the width of the whole range in
            // points.
            get { double w = 0; for (int c = C1; c <= Math.Min(C2, C1 + 2000); c++) w += ColumnPoints(Ws, c); return w; }
        }

        public double Height
        {
            // Only the first 100001 rows of the range are summed, so a taller range reports less
            // than its height. SpreadsheetGear's Height gives the height of the whole range in
            // points.
            get { double h = 0; for (int r = R1; r <= Math.Min(R2, R1 + 100000); r++) h += RowPoints(Ws, r); return h; }
        }

        public void AutoFit()
        {
            if (IsWholeRows && !IsWholeColumns) return;
            for (int c = C1; c <= Math.Min(C2, Math.Max(C1, Ws.LastCol)); c++)
            {
                try { Ws.Npoi.AutoSizeColumn(c); }
                catch (Exception) { }
            }
        }

        // ---- comments ----
        public IComment Comment
        {
            get
            {
                var c = Ws.GetCell(R1, C1)?.CellComment;
                return c == null ? null : new CommentView(this, c);
            }
        }

        public IComment AddComment(string text)
        {
            var cell = Ws.GetOrCreateCell(R1, C1);
            cell.RemoveCellComment();
            var drawing = Ws.Npoi.DrawingPatriarch ?? Ws.Npoi.CreateDrawingPatriarch();
            var helper = Book.Npoi.GetCreationHelper();
            var anchor = helper.CreateClientAnchor();
            anchor.Col1 = C1 + 1; anchor.Row1 = R1; anchor.Col2 = C1 + 4; anchor.Row2 = R1 + 4;
            var comment = drawing.CreateCellComment(anchor);
            comment.String = helper.CreateRichTextString(text ?? "");
            cell.CellComment = comment;
            Book.IsModified = true;
            return new CommentView(this, comment);
        }

        public void ClearComments()
        {
            foreach (var cell in ExistingCells()) if (cell.CellComment != null) cell.RemoveCellComment();
        }

        public IValidation Validation => new ValidationView(this);
    }

    public class ValidationView : IValidation
    {
        private readonly CellRange range;
        internal ValidationView(CellRange range) { this.range = range; }

        /// <summary>
        /// Only an XSSF sheet is changed here, and on any other sheet this does nothing. Every
        /// data-validation rule whose area touches the range is dropped whole, so cells outside the
        /// range lose it as well. SpreadsheetGear instead removes validation only from the cells of
        /// the range.
        /// </summary>
        public void Delete()
        {
            if (range.Ws.Npoi is NPOI.XSSF.UserModel.XSSFSheet x)
            {
                var ct = x.GetCTWorksheet();
                if (ct.dataValidations == null) return;
                var keep = ct.dataValidations.dataValidation.Where(v => !v.sqref.Split(' ').Any(a =>
                    Refs.TryParseArea(a, range.Ws.MaxRow, range.Ws.MaxCol, out _, out var r1, out var c1, out var r2, out var c2) &&
                    r1 <= range.R2 && r2 >= range.R1 && c1 <= range.C2 && c2 >= range.C1)).ToList();
                ct.dataValidations.dataValidation = keep;
                ct.dataValidations.count = (uint)keep.Count;
            }
        }
    }

    public class CommentView : IComment
    {
        private readonly CellRange range;
        private readonly NPOI.SS.UserModel.IComment comment;
        private Shapes.IShape shape;

        internal CommentView(CellRange range, NPOI.SS.UserModel.IComment comment)
        {
            this.range = range;
            this.comment = comment;
        }

        public string Text => comment.String?.String;
        /// <summary>
        /// The shape is made once per view with a fixed left, top, width and height (0, 0, 100, 60)
        /// and is not tied to the comment's anchor. Moving or resizing it leaves the comment as it
        /// was, unlike SpreadsheetGear, where the comment's shape is the comment box itself.
        /// </summary>
        public Shapes.IShape Shape => shape ?? (shape = new Shape(range.Ws, SpreadsheetGear.Shapes.ShapeType.Comment, SpreadsheetGear.Shapes.FormControlType.Label, 0, 0, 100, 60) { Name = "Comment " + range.Address });
        public void Delete() => range.Ws.GetCell(range.R1, range.C1)?.RemoveCellComment();
    }

    public class FontView : IFont
    {
        private readonly CellRange r;
        internal FontView(CellRange r) { this.r = r; }
        private StyleSpec S => r.Spec;
        public bool Bold { get => S.Bold; set => r.Apply("b=" + value, s => s.Bold = value); }
        public bool BoldDefined => r.Defined(s => s.Bold);
        public bool Italic { get => S.Italic; set => r.Apply("i=" + value, s => s.Italic = value); }
        public bool ItalicDefined => r.Defined(s => s.Italic);
        public string Name { get => S.FontName; set => r.Apply("fn=" + value, s => s.FontName = value); }
        public bool NameDefined => r.Defined(s => s.FontName);
        public double Size { get => S.FontSize; set => r.Apply("fs=" + value, s => s.FontSize = value); }
        public bool SizeDefined => r.Defined(s => s.FontSize);
        public Color Color
        {
            get => Color.FromArgb(S.FontColor ?? unchecked((int)0xFF000000));
            set { int v = value.ToArgb(); r.Apply("fc=" + v, s => s.FontColor = v); }
        }
        public bool ColorDefined => r.Defined(s => s.FontColor);
        public bool Strikethrough { get => S.Strike; set => r.Apply("st=" + value, s => s.Strike = value); }
        public bool StrikethroughDefined => r.Defined(s => s.Strike);
        public bool Subscript { get => S.TypeOffset == 2; set => r.Apply("sub=" + value, s => s.TypeOffset = value ? 2 : (s.TypeOffset == 2 ? 0 : s.TypeOffset)); }
        public bool Superscript { get => S.TypeOffset == 1; set => r.Apply("sup=" + value, s => s.TypeOffset = value ? 1 : (s.TypeOffset == 1 ? 0 : s.TypeOffset)); }

        public UnderlineStyle Underline
        {
            get
            {
                switch (S.Underline)
                {
                    case 1: return UnderlineStyle.Single;
                    case 2: return UnderlineStyle.Double;
                    case 0x21: return UnderlineStyle.SingleAccounting;
                    case 0x22: return UnderlineStyle.DoubleAccounting;
                    default: return UnderlineStyle.None;
                }
            }
            set
            {
                int u = value == UnderlineStyle.Single ? 1 : value == UnderlineStyle.Double ? 2 : value == UnderlineStyle.SingleAccounting ? 0x21 : value == UnderlineStyle.DoubleAccounting ? 0x22 : 0;
                r.Apply("u=" + u, s => s.Underline = u);
            }
        }
        public bool UnderlineDefined => r.Defined(s => s.Underline);
    }

    public class InteriorView : IInterior
    {
        private readonly CellRange r;
        internal InteriorView(CellRange r) { this.r = r; }

        public Color Color
        {
            get { var s = r.Spec; return s.Pattern == 0 ? Colors.Transparent : Color.FromArgb(s.FillColor ?? unchecked((int)0xFFFFFFFF)); }
            set
            {
                int v = value.ToArgb();
                if (value.A == 0) r.Apply("fill=none", s => { s.Pattern = 0; s.FillColor = null; });
                else r.Apply("fill=" + v, s => { if (s.Pattern == 0) s.Pattern = 1; s.FillColor = v; });
            }
        }

        public bool ColorDefined => r.Defined(s => s.Pattern == 0 ? null : s.FillColor);

        // A palette entry (1-56); -2 no fill, -1 automatic.
        public int ColorIndex
        {
            get { var s = r.Spec; return s.Pattern == 0 ? -2 : s.FillColor.HasValue ? r.Ws.Book.Styles.IndexOfColor(s.FillColor.Value) : -1; }
            set
            {
                if (value <= 0) { Color = Colors.Transparent; return; }
                Color = Color.FromArgb(r.Ws.Book.Styles.ColorOfIndex(value) ?? unchecked((int)0xFFFFFFFF));
            }
        }

        public Pattern Pattern { get => (Pattern)r.Spec.Pattern; set => r.Apply("pat=" + (int)value, s => s.Pattern = (int)value); }

        public Color PatternColor
        {
            get => Color.FromArgb(r.Spec.PatternColor ?? unchecked((int)0xFF000000));
            set { int v = value.ToArgb(); r.Apply("patc=" + v, s => s.PatternColor = v); }
        }
    }

    public class BordersView : IBorders
    {
        private readonly CellRange r;
        internal BordersView(CellRange r) { this.r = r; }

        public IBorder this[BordersIndex index] => new BorderView(r, index);

        private static readonly BordersIndex[] All = { BordersIndex.EdgeLeft, BordersIndex.EdgeRight, BordersIndex.EdgeTop, BordersIndex.EdgeBottom, BordersIndex.InsideHorizontal, BordersIndex.InsideVertical };

        public Color Color { get => this[BordersIndex.EdgeTop].Color; set { foreach (var i in All) this[i].Color = value; } }
        // A palette entry (1-56); -1 automatic.
        public int ColorIndex
        {
            get { var c = ((BorderView)this[BordersIndex.EdgeTop]).ColorOrAutomatic; return c.HasValue ? r.Ws.Book.Styles.IndexOfColor(c.Value) : -1; }
            set { foreach (var i in All) ((BorderView)this[i]).ColorOrAutomatic = value <= 0 ? null : r.Ws.Book.Styles.ColorOfIndex(value); }
        }
        public LineStyle LineStyle { get => this[BordersIndex.EdgeTop].LineStyle; set { foreach (var i in All) this[i].LineStyle = value; } }
        public BorderWeight Weight { get => this[BordersIndex.EdgeTop].Weight; set { foreach (var i in All) this[i].Weight = value; } }
    }

    public class BorderView : IBorder
    {
        private readonly CellRange r;
        private readonly BordersIndex index;

        internal BorderView(CellRange r, BordersIndex index)
        {
            this.r = r;
            this.index = index;
        }

        private int Side => index == BordersIndex.EdgeLeft || index == BordersIndex.InsideVertical ? 0 : index == BordersIndex.EdgeRight ? 1 : index == BordersIndex.EdgeTop ? 2 : index == BordersIndex.EdgeBottom || index == BordersIndex.InsideHorizontal ? 3 : 4;

        // Applies to the cells on the named edge, the inner edges, or the diagonals of the range.
        private void Apply(string key, Action<StyleSpec, int> change)
        {
            var ws = r.Ws;
            switch (index)
            {
                case BordersIndex.EdgeLeft: ws.ApplyStyle(r.R1, r.C1, r.R2, r.C1, key + "L", s => change(s, 0)); break;
                case BordersIndex.EdgeRight: ws.ApplyStyle(r.R1, r.C2, r.R2, r.C2, key + "R", s => change(s, 1)); break;
                case BordersIndex.EdgeTop: ws.ApplyStyle(r.R1, r.C1, r.R1, r.C2, key + "T", s => change(s, 2)); break;
                case BordersIndex.EdgeBottom: ws.ApplyStyle(r.R2, r.C1, r.R2, r.C2, key + "B", s => change(s, 3)); break;
                case BordersIndex.InsideHorizontal: if (r.R2 > r.R1) ws.ApplyStyle(r.R1, r.C1, r.R2 - 1, r.C2, key + "B", s => change(s, 3)); break;
                case BordersIndex.InsideVertical: if (r.C2 > r.C1) ws.ApplyStyle(r.R1, r.C1, r.R2, r.C2 - 1, key + "R", s => change(s, 1)); break;
                default:
                    int kind = index == BordersIndex.DiagonalDown ? 2 : 1;
                    r.Apply(key + "D" + kind, s => { change(s, 4); s.DiagonalKind = s.Border[4] == 0 ? 0 : (s.DiagonalKind | kind); });
                    break;
            }
        }

        // The cells on the edge, the inner edges or the diagonals that this border stands for.
        private bool Defined<T>(Func<StyleSpec, T> get)
        {
            switch (index)
            {
                case BordersIndex.EdgeLeft: return r.Defined(r.R1, r.C1, r.R2, r.C1, get);
                case BordersIndex.EdgeRight: return r.Defined(r.R1, r.C2, r.R2, r.C2, get);
                case BordersIndex.EdgeTop: return r.Defined(r.R1, r.C1, r.R1, r.C2, get);
                case BordersIndex.EdgeBottom: return r.Defined(r.R2, r.C1, r.R2, r.C2, get);
                case BordersIndex.InsideHorizontal: return r.R2 == r.R1 || r.Defined(r.R1, r.C1, r.R2 - 1, r.C2, get);
                case BordersIndex.InsideVertical: return r.C2 == r.C1 || r.Defined(r.R1, r.C1, r.R2, r.C2 - 1, get);
                default: return r.Defined(get);
            }
        }

        private StyleSpec Edge => r.Ws.SpecAt(index == BordersIndex.EdgeBottom ? r.R2 : r.R1, index == BordersIndex.EdgeRight ? r.C2 : r.C1);

        private int Current => Edge.Border[Side];

        internal int? ColorOrAutomatic
        {
            get => Edge.BorderColor[Side];
            set => Apply("bc=" + value, (s, i) => s.BorderColor[i] = value);
        }

        public Color Color
        {
            get => Color.FromArgb(ColorOrAutomatic ?? unchecked((int)0xFF000000));
            set => ColorOrAutomatic = value.ToArgb();
        }

        public bool ColorDefined => Defined(s => s.BorderColor[Side]);

        public LineStyle LineStyle
        {
            get => ToLineStyle(Current);
            set => Apply("bl=" + value, (s, i) => s.Border[i] = ToBorder(value, s.Border[i] == 0 ? BorderWeight.Thin : ToWeight(s.Border[i])));
        }

        public bool LineStyleDefined => Defined(s => ToLineStyle(s.Border[Side]));

        public BorderWeight Weight
        {
            get => ToWeight(Current);
            set => Apply("bw=" + value, (s, i) => s.Border[i] = ToBorder(s.Border[i] == 0 ? LineStyle.Continuous : ToLineStyle(s.Border[i]), value));
        }

        public bool WeightDefined => Defined(s => ToWeight(s.Border[Side]));

        // NPOI border styles: 0 none, 1 thin, 2 medium, 3 dashed, 4 dotted, 5 thick, 6 double, 7 hair, 8 medium dashed,
        // 9 dash-dot, 10 medium dash-dot, 11 dash-dot-dot, 12 medium dash-dot-dot, 13 slanted dash-dot.
        internal static int ToBorder(LineStyle ls, BorderWeight w)
        {
            bool medium = w == BorderWeight.Medium || w == BorderWeight.Thick;
            switch (ls)
            {
                case LineStyle.None: return 0;
                case LineStyle.Dash: return medium ? 8 : 3;
                case LineStyle.DashDot: return medium ? 10 : 9;
                case LineStyle.DashDotDot: return medium ? 12 : 11;
                case LineStyle.Dot: return 4;
                case LineStyle.Double: return 6;
                case LineStyle.SlantDashDot: return 13;
                default: return w == BorderWeight.Hairline ? 7 : w == BorderWeight.Medium ? 2 : w == BorderWeight.Thick ? 5 : 1;
            }
        }

        internal static LineStyle ToLineStyle(int b)
        {
            switch (b)
            {
                case 0: return LineStyle.None;
                case 3: case 8: return LineStyle.Dash;
                case 4: return LineStyle.Dot;
                case 6: return LineStyle.Double;
                case 9: case 10: return LineStyle.DashDot;
                case 11: case 12: return LineStyle.DashDotDot;
                case 13: return LineStyle.SlantDashDot;
                default: return LineStyle.Continuous;
            }
        }

        internal static BorderWeight ToWeight(int b)
        {
            switch (b)
            {
                case 7: return BorderWeight.Hairline;
                case 2: case 8: case 10: case 12: case 13: return BorderWeight.Medium;
                case 5: case 6: return BorderWeight.Thick;
                default: return BorderWeight.Thin;
            }
        }
    }
}
