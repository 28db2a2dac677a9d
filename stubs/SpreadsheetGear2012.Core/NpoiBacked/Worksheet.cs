// Stands in for SpreadsheetGear: a worksheet over an NPOI sheet, with its cell values (IValues), names, page setup and window.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using NPOI.SS.UserModel;
using NPOI.SS.Util;
using NISheet = NPOI.SS.UserModel.ISheet;
using CellsIValue = SpreadsheetGear.Advanced.Cells.IValue;

namespace SpreadsheetGear.NpoiBacked
{
    public class Worksheet : IWorksheet, Advanced.Cells.IValues
    {
        internal readonly Workbook Book;
        internal NISheet Npoi;
        private readonly WorksheetWindowInfo window;
        private readonly ShapeCollection shapes;
        private DataFormatter formatter;

        internal Worksheet(Workbook book)
        {
            Book = book;
            window = new WorksheetWindowInfo(this);
            shapes = new ShapeCollection(this);
        }

        internal IRange Selection, ActiveCellRange;

        internal int MaxRow => Book.MaxRow;
        internal int MaxCol => Book.MaxCol;
        internal CultureInfo Culture => Book.Set.Culture;

        // ---- ISheet ----
        public string Name
        {
            get => Npoi.SheetName;
            set { Book.Npoi.SetSheetName(Index, value); Book.Changed(); }
        }

        public int Index => Book.Npoi.GetSheetIndex(Npoi);

        public SheetVisibility Visible
        {
            get => Book.Npoi.IsSheetVeryHidden(Index) ? SheetVisibility.VeryHidden : Book.Npoi.IsSheetHidden(Index) ? SheetVisibility.Hidden : SheetVisibility.Visible;
            set
            {
                Book.Npoi.SetSheetHidden(Index, value == SheetVisibility.Visible ? SheetState.Visible : value == SheetVisibility.Hidden ? SheetState.Hidden : SheetState.VeryHidden);
                Book.Changed();
            }
        }

        public IWorkbook Workbook => Book;
        public IWorkbookSet WorkbookSet => Book.Set;

        public void Delete()
        {
            Book.Npoi.RemoveSheetAt(Index);
            Book.Rebind();
            Book.Changed();
        }

        public void Select() => Book.ActiveWorksheet = this;

        // ---- IWorksheet ----
        public IRange Cells => new CellRange(this, 0, 0, MaxRow, MaxCol);
        public IRange Range => Cells;

        public IRange UsedRange
        {
            get
            {
                int r1 = int.MaxValue, r2 = -1, c1 = int.MaxValue, c2 = -1;
                foreach (IRow row in Npoi)
                {
                    if (row.LastCellNum <= 0) continue;
                    r1 = Math.Min(r1, row.RowNum);
                    r2 = Math.Max(r2, row.RowNum);
                    c1 = Math.Min(c1, Math.Max(0, (int)row.FirstCellNum));
                    c2 = Math.Max(c2, row.LastCellNum - 1);
                }
                if (r2 < 0) return new CellRange(this, 0, 0, 0, 0);
                return new CellRange(this, r1, c1, r2, c2);
            }
        }

        public INames Names => new NameCollection(Book, this);
        public IOutline Outline => new Outline(this);
        public IPageSetup PageSetup => new PageSetup(this);
        public Shapes.IShapes Shapes => shapes;
        public IWorksheetWindowInfo WindowInfo => window;

        public bool ProtectContents
        {
            get => Npoi.Protect;
            set { Npoi.ProtectSheet(value ? "" : null); }
        }

        public void Protect(string password) => Npoi.ProtectSheet(password ?? "");
        // A sheet locked with a password opens only with that password: another one is refused.
        public void Unprotect(string password)
        {
            if (Npoi.Protect && !PasswordFits(password ?? "")) throw new InvalidOperationException("The password is not correct.");
            Npoi.ProtectSheet(null);
        }

        private bool PasswordFits(string password) => Npoi is NPOI.XSSF.UserModel.XSSFSheet x
            ? x.ValidateSheetPassword("") || x.ValidateSheetPassword(password)
            : ((NPOI.HSSF.UserModel.HSSFSheet)Npoi).Password == 0 || ((NPOI.HSSF.UserModel.HSSFSheet)Npoi).Password == (short)NPOI.POIFS.Crypt.CryptoFunctions.CreateXorVerifier1(password);

        public IWorksheet CopyAfter(ISheet after) => CopyTo((Worksheet)after, 1);

        private IWorksheet CopyTo(Worksheet target, int offset)
        {
            var tb = target.Book;
            int pos = target.Index + offset;
            if (tb == Book)
            {
                var clone = Book.Npoi.CloneSheet(Index);
                string name = Book.UniqueSheetName(Name);
                Book.Npoi.SetSheetName(Book.Npoi.GetSheetIndex(clone), name);
                Book.Npoi.SetSheetOrder(clone.SheetName, pos);
                Book.Rebind();
                Book.Changed();
                return Book.SheetList.First(s => s.Npoi == clone);
            }
            var dst = tb.AddSheet(pos, tb.UniqueSheetName(Name));
            Converter.CopySheet(this, dst);
            return dst;
        }

        /// <summary>
        /// This stub evaluates by writing the formula into the sheet's bottom-right cell and
        /// removing it afterwards, turning any failure into #VALUE!; SpreadsheetGear evaluates the
        /// formula without writing to any cell.
        /// </summary>
        public object EvaluateValue(string formula)
        {
            if (string.IsNullOrEmpty(formula)) return null;
            formula = Refs.DelocalizeFormula(formula.Trim(), Culture);
            if (formula.StartsWith("=")) formula = formula.Substring(1);
            formula = Book.WithLoneCallNames(formula) ?? formula;
            int r = MaxRow, c = MaxCol;
            bool newRow = Npoi.GetRow(r) == null;
            var row = Npoi.GetRow(r) ?? Npoi.CreateRow(r);
            var cell = row.CreateCell(c);
            try
            {
                Book.Stale();
                return EvaluateIn(cell, formula);
            }
            catch (Exception)
            {
                return ValueError.Value;
            }
            finally
            {
                row.RemoveCell(cell);
                if (newRow) Npoi.RemoveRow(row);
                Book.Stale();
            }
        }

        // Works out a formula in a cell that only serves for that; the evaluator is told of the new formula.
        internal object EvaluateIn(ICell cell, string formula)
        {
            SetFormulaRaw(cell, formula);
            Book.Changed(cell, true);
            var v = Book.Evaluator.Evaluate(cell);
            if (v == null) return null;
            switch (v.CellType)
            {
                case CellType.Numeric: return v.NumberValue;
                case CellType.String: return v.StringValue;
                case CellType.Boolean: return v.BooleanValue;
                case CellType.Error: return ErrorOf(v.ErrorValue);
                default: return null;
            }
        }

        // ---- cells ----
        internal ICell GetCell(int r, int c) => Npoi.GetRow(r)?.GetCell(c);

        // A cell that takes a constant: a formula there is dropped, as a value typed over it replaces it; so is an xlsx
        // text, which may be an inline string (other tools than NPOI write those) that NPOI keeps reading over a new value.
        internal ICell GetValueCell(int r, int c)
        {
            var cell = GetOrCreateCell(r, c);
            if (cell.CellType == CellType.Formula || cell.CellType == CellType.String && cell is NPOI.XSSF.UserModel.XSSFCell) cell.SetBlank();
            return cell;
        }

        internal ICell GetOrCreateCell(int r, int c)
        {
            var row = Npoi.GetRow(r) ?? Npoi.CreateRow(r);
            var cell = row.GetCell(c);
            if (cell != null) return cell;
            cell = row.CreateCell(c);
            var st = row.IsFormatted ? row.RowStyle : Npoi.GetColumnStyle(c);
            if (st != null) cell.CellStyle = st;
            return cell;
        }

        internal ICellStyle StyleAt(int r, int c)
        {
            var row = Npoi.GetRow(r);
            var cell = row?.GetCell(c);
            if (cell != null) return cell.CellStyle;
            if (row != null && row.IsFormatted) return row.RowStyle;
            return Npoi.GetColumnStyle(c) ?? Book.Npoi.GetCellStyleAt(0);
        }

        internal StyleSpec SpecAt(int r, int c) => Book.Styles.Spec(StyleAt(r, c));

        internal int LastRow => Npoi.PhysicalNumberOfRows == 0 ? -1 : Npoi.LastRowNum;

        internal int LastCol
        {
            get
            {
                int c = -1;
                foreach (IRow row in Npoi) c = Math.Max(c, row.LastCellNum - 1);
                return c;
            }
        }

        internal static ValueError ErrorOf(int code)
        {
            switch (code)
            {
                case 0: return ValueError.Null;
                case 7: return ValueError.Div0;
                case 15: return ValueError.Value;
                case 23: return ValueError.Ref;
                case 29: return ValueError.Name;
                case 36: return ValueError.Num;
                default: return ValueError.NA;
            }
        }

        internal static byte CodeOf(ValueError e)
        {
            switch (e)
            {
                case ValueError.Null: return 0;
                case ValueError.Div0: return 7;
                case ValueError.Value: return 15;
                case ValueError.Ref: return 23;
                case ValueError.Name: return 29;
                case ValueError.Num: return 36;
                default: return 42;
            }
        }

        internal static string ErrorText(ValueError e)
        {
            switch (e)
            {
                case ValueError.Null: return "#NULL!";
                case ValueError.Div0: return "#DIV/0!";
                case ValueError.Value: return "#VALUE!";
                case ValueError.Ref: return "#REF!";
                case ValueError.Name: return "#NAME?";
                case ValueError.Num: return "#NUM!";
                default: return "#N/A";
            }
        }

        internal CellType ResultType(ICell cell)
        {
            if (cell == null) return CellType.Blank;
            if (cell.CellType != CellType.Formula) return cell.CellType;
            if (Book.AutoCalc) Book.EvaluateCell(cell);
            return cell.CachedFormulaResultType;
        }

        internal object ValueOf(ICell cell)
        {
            switch (ResultType(cell))
            {
                case CellType.Numeric: return cell.NumericCellValue;
                case CellType.String: return cell.StringCellValue;
                case CellType.Boolean: return cell.BooleanCellValue;
                case CellType.Error: return ErrorOf(cell.ErrorCellValue);
                default: return null;
            }
        }

        internal DataFormatter Formatter => formatter ?? (formatter = new DataFormatter(Culture));

        internal string TextOf(ICell cell)
        {
            var v = ValueOf(cell);
            switch (v)
            {
                case null: return "";
                case string s: return s;
                case bool b: return b ? "TRUE" : "FALSE";
                case ValueError e: return ErrorText(e);
                case double d:
                    var st = cell.CellStyle;
                    string fmt = st?.GetDataFormatString() ?? "General";
                    if (fmt == "@") fmt = "General";
                    try { return Formatter.FormatRawCellContents(d, st?.DataFormat ?? 0, fmt); }
                    catch (Exception) { return d.ToString(Culture); }
                default: return v.ToString();
            }
        }

        internal string FormulaOf(ICell cell)
        {
            if (cell == null) return "";
            switch (cell.CellType)
            {
                case CellType.Formula: return "=" + Refs.LocalizeFormula(cell.CellFormula, Culture);
                case CellType.Numeric:
                    if (DateUtil.IsCellDateFormatted(cell)) return TextOf(cell);
                    return cell.NumericCellValue.ToString("G15", Culture);
                case CellType.String: return cell.StringCellValue;
                case CellType.Boolean: return cell.BooleanCellValue ? "TRUE" : "FALSE";
                case CellType.Error: return ErrorText(ErrorOf(cell.ErrorCellValue));
                default: return "";
            }
        }

        private static readonly Regex MissingName = new Regex("named range '([^']+)'", RegexOptions.Compiled);

        // Sets a formula; names not yet defined are added as #REF! names (as a name defined later would be).
        internal void SetFormulaRaw(ICell cell, string formula)
        {
            for (int attempt = 0; ; attempt++)
            {
                try
                {
                    cell.SetCellFormula(formula);
                    return;
                }
                catch (Exception ex)
                {
                    var m = MissingName.Match(ex.Message);
                    if (!m.Success || attempt > 50) throw;
                    var n = Book.Npoi.CreateName();
                    n.NameName = m.Groups[1].Value;
                    n.RefersToFormula = "#REF!";
                }
            }
        }

        internal void SetFormulaAt(int r, int c, string formula)
        {
            formula = Refs.DelocalizeFormula(formula.Trim(), Culture);
            if (formula.StartsWith("=")) formula = formula.Substring(1);
            var cell = GetOrCreateCell(r, c);
            SetFormulaRaw(cell, formula);
            Book.Changed(cell, true);
        }

        // Sets a value as the Value property does: a string is text (not read as typed entry), an empty one clears the cell.
        internal void SetValueAt(int r, int c, object v)
        {
            if (v == null || v is DBNull || v is string e0 && e0.Length == 0)
            {
                var cell0 = GetCell(r, c);
                if (cell0 != null) { cell0.SetBlank(); Book.Changed(cell0); }
                return;
            }
            switch (v)
            {
                case string s: GetValueCell(r, c).SetCellValue(s); break;
                case bool b: GetValueCell(r, c).SetCellValue(b); break;
                case DateTime d:
                    var dc = GetValueCell(r, c);
                    dc.SetCellValue(d.ToOADate());
                    if (SpecAt(r, c).Format == "General")
                        ApplyStyle(r, c, r, c, "fmt:date", s => s.Format = d.TimeOfDay == TimeSpan.Zero ? "m/d/yyyy" : "m/d/yyyy h:mm");
                    break;
                case ValueError e: GetValueCell(r, c).SetCellErrorValue(CodeOf(e)); break;
                case char ch: GetValueCell(r, c).SetCellValue(ch.ToString()); break;
                default:
                    if (v is IConvertible && !(v is Enum) || v is Enum)
                    {
                        try { GetValueCell(r, c).SetCellValue(Convert.ToDouble(v, CultureInfo.InvariantCulture)); break; }
                        catch (Exception) { }
                    }
                    GetValueCell(r, c).SetCellValue(v.ToString());
                    break;
            }
            Book.Changed(GetCell(r, c));
        }

        internal void Enter(int r, int c, string s)
        {
            if (s.Length > 1 && s[0] == '=')
            {
                try { SetFormulaAt(r, c, s); return; }
                catch (Exception) { }
            }
            var cell = GetValueCell(r, c);
            string fmt = cell.CellStyle?.GetDataFormatString();
            if (s.Length == 0) cell.SetBlank();
            else if (fmt == "@") cell.SetCellValue(s);
            else if (s[0] == '\'') cell.SetCellValue(s.Substring(1));
            else if (TryNumber(s, out var d, out bool percent))
            {
                cell.SetCellValue(d);
                if (percent && (fmt == null || fmt == "General")) ApplyStyle(r, c, r, c, "fmt:pct", x => x.Format = "0%");
            }
            else if (string.Equals(s, "TRUE", StringComparison.OrdinalIgnoreCase)) cell.SetCellValue(true);
            else if (string.Equals(s, "FALSE", StringComparison.OrdinalIgnoreCase)) cell.SetCellValue(false);
            else cell.SetCellValue(s);
            Book.Changed(cell);
        }

        private bool TryNumber(string s, out double d, out bool percent)
        {
            percent = false;
            string t = s.Trim();
            if (t.EndsWith("%")) { percent = true; t = t.Substring(0, t.Length - 1); }
            if (t.Length == 0 || t != s.Trim().TrimEnd('%') || char.IsWhiteSpace(s[0])) { d = 0; return false; }
            var nf = Culture.NumberFormat;
            if (double.TryParse(t, NumberStyles.Float | NumberStyles.AllowThousands, Culture, out d) && (t.IndexOf(nf.NumberGroupSeparator, StringComparison.Ordinal) < 0 || Regex.IsMatch(t, @"^[-+]?\d{1,3}(" + Regex.Escape(nf.NumberGroupSeparator) + @"\d{3})*(" + Regex.Escape(nf.NumberDecimalSeparator) + @"\d*)?$")))
            {
                if (percent) d /= 100;
                return true;
            }
            return false;
        }

        // Applies a format change to the cells of an area; whole rows and columns change their own format and their existing cells.
        internal void ApplyStyle(int r1, int c1, int r2, int c2, string key, Action<StyleSpec> change)
        {
            var styles = Book.Styles;
            bool wholeCols = r1 == 0 && r2 >= MaxRow;
            bool wholeRows = c1 == 0 && c2 >= MaxCol;
            if (wholeCols && !wholeRows)
            {
                for (int c = c1; c <= c2; c++) Npoi.SetDefaultColumnStyle(c, styles.Changed(Npoi.GetColumnStyle(c), key, change));
            }
            if (wholeRows && !wholeCols)
            {
                for (int r = r1; r <= r2; r++)
                {
                    var row = Npoi.GetRow(r) ?? Npoi.CreateRow(r);
                    row.RowStyle = styles.Changed(row.IsFormatted ? row.RowStyle : null, key, change);
                }
            }
            if (wholeCols || wholeRows)
            {
                foreach (IRow row in Npoi)
                {
                    if (row.RowNum < r1 || row.RowNum > r2) continue;
                    foreach (var cell in row.Cells.ToList())
                        if (cell.ColumnIndex >= c1 && cell.ColumnIndex <= c2) cell.CellStyle = styles.Changed(cell.CellStyle, key, change);
                }
            }
            else
            {
                for (int r = r1; r <= r2; r++)
                    for (int c = c1; c <= c2; c++)
                    {
                        var cell = GetOrCreateCell(r, c);
                        cell.CellStyle = styles.Changed(cell.CellStyle, key, change);
                    }
            }
            Book.IsModified = true;
        }

        // ---- IValues ----
        public CellsIValue this[int row, int column]
        {
            get
            {
                var cell = GetCell(row, column);
                if (cell == null || cell.CellType == CellType.Blank) return null;
                return new CellValue(this, cell);
            }
        }

        public void SetNumber(int row, int column, double number) { var c = GetOrCreateCell(row, column); c.SetCellValue(number); Book.Changed(c); }
        public void SetText(int row, int column, string text)
        {
            if (text == null) { Clear(row, column); return; }
            var c = GetOrCreateCell(row, column);
            c.SetCellValue(text);
            Book.Changed(c);
        }
        public void SetLogical(int row, int column, bool logical) { var c = GetOrCreateCell(row, column); c.SetCellValue(logical); Book.Changed(c); }
        public void SetError(int row, int column, ValueError error) { var c = GetOrCreateCell(row, column); c.SetCellErrorValue(CodeOf(error)); Book.Changed(c); }
        public void SetFormula(int row, int column, string formula) => SetFormulaAt(row, column, formula);
        public void Clear(int row, int column) { var c = GetCell(row, column); if (c != null) { c.SetBlank(); Book.Changed(c); } }

        public override string ToString() => Name;
    }

    // A cell's value as IValues gives it.
    public class CellValue : CellsIValue
    {
        private readonly object value;

        internal CellValue(Worksheet ws, ICell cell)
        {
            value = ws.ValueOf(cell);
            HasFormula = cell.CellType == CellType.Formula;
            Formula = HasFormula ? "=" + Refs.LocalizeFormula(cell.CellFormula, ws.Culture) : null;
            text = value is double ? null : ws.TextOf(cell);
        }

        internal CellValue(object value)
        {
            this.value = value;
        }

        private readonly string text;
        public Advanced.Cells.ValueType Type => value == null ? Advanced.Cells.ValueType.Empty : value is double ? Advanced.Cells.ValueType.Number : value is string ? Advanced.Cells.ValueType.Text : value is bool ? Advanced.Cells.ValueType.Logical : Advanced.Cells.ValueType.Error;
        public double Number => value is double d ? d : value is bool b ? (b ? 1 : 0) : 0;
        public string Text => value is string s ? s : value is double d ? d.ToString("G15", CultureInfo.CurrentCulture) : value is bool b ? (b ? "TRUE" : "FALSE") : value is ValueError e ? Worksheet.ErrorText(e) : text;
        public bool Logical => value is bool b && b;
        public ValueError Error => value is ValueError e ? e : ValueError.NA;
        public bool IsEmpty => value == null;
        public bool IsNumber => value is double;
        public bool HasFormula { get; }
        public string Formula { get; }
    }

    public class Outline : IOutline
    {
        private readonly Worksheet ws;
        internal Outline(Worksheet ws) { this.ws = ws; }
        public SummaryRow SummaryRow { get => ws.Npoi.RowSumsBelow ? SummaryRow.Below : SummaryRow.Above; set => ws.Npoi.RowSumsBelow = value == SummaryRow.Below; }
        public SummaryColumn SummaryColumn { get => ws.Npoi.RowSumsRight ? SummaryColumn.Right : SummaryColumn.Left; set => ws.Npoi.RowSumsRight = value == SummaryColumn.Right; }
    }

    public class PageSetup : IPageSetup
    {
        private readonly Worksheet ws;
        internal PageSetup(Worksheet ws) { this.ws = ws; }
        private NISheet S => ws.Npoi;
        public string CenterFooter { get => S.Footer.Center; set => S.Footer.Center = value; }
        public string CenterHeader { get => S.Header.Center; set => S.Header.Center = value; }
        public string LeftFooter { get => S.Footer.Left; set => S.Footer.Left = value; }
        public string LeftHeader { get => S.Header.Left; set => S.Header.Left = value; }
        public string RightFooter { get => S.Footer.Right; set => S.Footer.Right = value; }
        public string RightHeader { get => S.Header.Right; set => S.Header.Right = value; }
        public bool FitToPages { get => S.FitToPage; set => S.FitToPage = value; }
        public object FitToPagesTall { get => (int)S.PrintSetup.FitHeight; set { if (value is bool b) { if (!b) S.PrintSetup.FitHeight = 0; } else S.PrintSetup.FitHeight = Convert.ToInt16(value); } }
        public object FitToPagesWide { get => (int)S.PrintSetup.FitWidth; set { if (value is bool b) { if (!b) S.PrintSetup.FitWidth = 0; } else S.PrintSetup.FitWidth = Convert.ToInt16(value); } }
        public PageOrientation Orientation { get => S.PrintSetup.Landscape ? PageOrientation.Landscape : PageOrientation.Portrait; set => S.PrintSetup.Landscape = value == PageOrientation.Landscape; }
        public string PrintArea
        {
            get => ws.Book.Npoi.GetPrintArea(ws.Index);
            set { if (string.IsNullOrEmpty(value)) ws.Book.Npoi.RemovePrintArea(ws.Index); else ws.Book.Npoi.SetPrintArea(ws.Index, value.TrimStart('=').Split('!').Last()); }
        }
        public string PrintTitleRows
        {
            get => S.RepeatingRows?.FormatAsString();
            set { if (string.IsNullOrEmpty(value)) S.RepeatingRows = null; else S.RepeatingRows = CellRangeAddress.ValueOf(value.TrimStart('=').Split('!').Last()); }
        }
        /// <summary>
        /// A bool is ignored in this stub, so setting false does not switch printing over to
        /// FitToPages; in SpreadsheetGear, as in Excel's PageSetup.Zoom, false means the FitToPages
        /// settings govern printing.
        /// </summary>
        public object Zoom { get => (int)S.PrintSetup.Scale; set { if (!(value is bool)) S.PrintSetup.Scale = Convert.ToInt16(value); } }
    }

    public class Pane : IPane
    {
        private readonly WorksheetWindowInfo w;
        internal Pane(WorksheetWindowInfo w, int index) { this.w = w; Index = index; }
        public int Index { get; }
        private bool Scrolls(bool rows) => rows ? (w.SplitRows == 0 || Index >= 2 || (w.SplitColumns == 0 && Index == 1)) : (w.SplitColumns == 0 || Index % 2 == 1 || (w.SplitRows == 0 && Index == 1));
        public int ScrollRow { get => Scrolls(true) ? w.ScrollRow : 0; set { if (Scrolls(true)) w.ScrollRow = value; } }
        public int ScrollColumn { get => Scrolls(false) ? w.ScrollColumn : 0; set { if (Scrolls(false)) w.ScrollColumn = value; } }
    }

    public class PaneCollection : IPanes
    {
        private readonly WorksheetWindowInfo w;
        internal PaneCollection(WorksheetWindowInfo w) { this.w = w; }
        public IPane this[int index] => new Pane(w, index);
        public int Count => (w.SplitRows > 0 ? 2 : 1) * (w.SplitColumns > 0 ? 2 : 1);
        public IEnumerator GetEnumerator() => Enumerable.Range(0, Count).Select(i => this[i]).ToList().GetEnumerator();
    }

    public class WorksheetWindowInfo : IWorksheetWindowInfo
    {
        private readonly Worksheet ws;
        /// <summary>
        /// In this stub the scroll position lives only in these fields and is never written to the
        /// NPOI sheet, so it is lost on save; SpreadsheetGear keeps a sheet's scroll position with
        /// the workbook.
        /// </summary>
        private int scrollRow, scrollColumn;
        internal WorksheetWindowInfo(Worksheet ws) { this.ws = ws; }

        private void Raise() => ws.Book.RaiseView();
        public IPane ActivePane => new Pane(this, Panes.Count - 1);
        public IPanes Panes => new PaneCollection(this);
        public bool DisplayGridlines { get => ws.Npoi.DisplayGridlines; set { ws.Npoi.DisplayGridlines = value; Raise(); } }
        public bool DisplayHeadings { get => ws.Npoi.DisplayRowColHeadings; set { ws.Npoi.DisplayRowColHeadings = value; Raise(); } }
        /// <summary>
        /// In this stub this is a plain property that the NPOI sheet never sees, so it does not
        /// survive a save or reopen; in SpreadsheetGear it is part of the sheet's saved window
        /// settings.
        /// </summary>
        public bool DisplayOutline { get; set; } = true;
        public bool DisplayZeros { get => ws.Npoi.DisplayZeros; set { ws.Npoi.DisplayZeros = value; Raise(); } }

        public bool FreezePanes
        {
            get => ws.Npoi.PaneInformation?.IsFreezePane() ?? false;
            set
            {
                if (value) ws.Npoi.CreateFreezePane(SplitColumns, SplitRows);
                else ws.Npoi.CreateFreezePane(0, 0);
                Raise();
            }
        }

        public int ScrollRow { get => Math.Max(scrollRow, SplitRows); set { scrollRow = Math.Max(0, value); Raise(); } }
        public int ScrollColumn { get => Math.Max(scrollColumn, SplitColumns); set { scrollColumn = Math.Max(0, value); Raise(); } }

        public int SplitRows
        {
            get { var p = ws.Npoi.PaneInformation; return p == null ? 0 : p.HorizontalSplitPosition; }
            // Here, setting a split always makes a frozen pane, and setting FreezePanes to false
            // clears the split as well; in SpreadsheetGear, as in Excel, a split can stay in place
            // without being frozen.
            set { ws.Npoi.CreateFreezePane(SplitColumns, value); Raise(); }
        }

        public int SplitColumns
        {
            get { var p = ws.Npoi.PaneInformation; return p == null ? 0 : p.VerticalSplitPosition; }
            set { ws.Npoi.CreateFreezePane(value, SplitRows); Raise(); }
        }

        /// <summary>
        /// The zoom is clamped to 10 through 400 and kept only in this object, not in the NPOI
        /// sheet; SpreadsheetGear saves a sheet's zoom with the workbook.
        /// </summary>
        private int zoom = 100;
        public int Zoom { get => zoom; set { zoom = Math.Max(10, Math.Min(400, value)); Raise(); } }
    }
}
