// Stand-in for GemBox.Spreadsheet (GemBox.Spreadsheet.dll): an Excel workbook (xls or xlsx) with
// its sheets, cells, rows, columns and defined names, calculated and saved. NPOI does the work.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using NPOI.SS.Util;
using NPOI.XSSF.UserModel;

namespace GemBox.Spreadsheet
{
    public enum SheetVisibility { Visible = 0, Hidden = 1, VeryHidden = 2 }

    public enum CellValueType { Null = 0, Int = 1, Double = 2, Decimal = 3, Single = 4, String = 5, DateTime = 6, Boolean = 7, Error = 8 }

    [Flags]
    public enum ClearOptions { Content = 1, Format = 2, All = 3 }

    public static class SpreadsheetInfo
    {
        /// <summary>The library's own key: kept as given, checked against nothing.</summary>
        public static void SetLicense(string serialKey) => _key = serialKey;
        private static string _key;
    }

    public class ExcelFile
    {
        internal readonly IWorkbook Book;

        internal ExcelFile(IWorkbook book)
        {
            Book = book;
            Worksheets = new ExcelWorksheetCollection(this);
            DefinedNames = new DefinedNameCollection(this);
        }

        public ExcelWorksheetCollection Worksheets { get; }
        public DefinedNameCollection DefinedNames { get; }

        public static ExcelFile Load(string path)
        {
            using (var ms = new MemoryStream(File.ReadAllBytes(path)))
                return new ExcelFile(WorkbookFactory.Create(ms));
        }

        /// <summary>Computes every formula and keeps its result in the cell; a formula that can't be computed keeps its last result.</summary>
        public void Calculate()
        {
            IFormulaEvaluator evaluator = Book.GetCreationHelper().CreateFormulaEvaluator();
            evaluator.ClearAllCachedResultValues();
            for (int s = 0; s < Book.NumberOfSheets; s++)
                foreach (IRow row in Book.GetSheetAt(s))
                    foreach (ICell cell in row.Cells)
                        if (cell.CellType == CellType.Formula)
                            try { evaluator.EvaluateFormulaCell(cell); } catch (Exception) { }
        }

        /// <summary>Saves the workbook; the file's extension decides between xls and xlsx.</summary>
        public void Save(string path)
        {
            bool xls = Path.GetExtension(path).Equals(".xls", StringComparison.OrdinalIgnoreCase);
            // Only the loaded format can be written: a workbook read from xls saves only to .xls,
            // and one read from xlsx saves to any other extension, always as xlsx. GemBox itself
            // converts between formats on save, choosing the format by the extension.
            if (xls != (Book is HSSFWorkbook))
                throw new NotSupportedException("The workbook keeps its own format (" + (Book is HSSFWorkbook ? "xls" : "xlsx") + "): " + path);
            using (var ms = new MemoryStream())
            {
                Book.Write(ms, true);
                File.WriteAllBytes(path, ms.ToArray());
            }
        }
    }

    public class ExcelWorksheetCollection : IEnumerable<ExcelWorksheet>
    {
        private readonly ExcelFile _file;
        private readonly Dictionary<ISheet, ExcelWorksheet> _wrappers = new Dictionary<ISheet, ExcelWorksheet>();
        internal ExcelWorksheetCollection(ExcelFile file) { _file = file; }

        public int Count => _file.Book.NumberOfSheets;

        public ExcelWorksheet this[int index] => Wrap(_file.Book.GetSheetAt(index));

        /// <summary>The sheet of that name, whatever its letter case; Nothing when there is none.</summary>
        public ExcelWorksheet this[string name]
        {
            get
            {
                for (int i = 0; i < Count; i++)
                    if (string.Equals(_file.Book.GetSheetName(i), name, StringComparison.OrdinalIgnoreCase)) return this[i];
                return null;
            }
        }

        /// <summary>Adds a sheet holding the values and formulas of a sheet of this or another file, with its hidden rows and columns and column widths.</summary>
        public ExcelWorksheet AddCopy(string name, ExcelWorksheet source)
        {
            ISheet target = _file.Book.CreateSheet(name);
            ISheet from = source.Sheet;
            int maxCol = 0;
            foreach (IRow srcRow in from)
            {
                IRow row = target.CreateRow(srcRow.RowNum);
                if (srcRow.ZeroHeight) row.ZeroHeight = true;
                foreach (ICell srcCell in srcRow.Cells)
                {
                    // Only values, formulas, hidden rows and columns, column widths and merged
                    // regions are copied; cell styles and row heights are not. A date cell
                    // therefore arrives as a plain number without its date format. GemBox's
                    // AddCopy copies the sheet together with its formatting.
                    ICell cell = row.CreateCell(srcCell.ColumnIndex);
                    maxCol = Math.Max(maxCol, srcCell.ColumnIndex);
                    object value = ExcelCell.Read(srcCell);
                    if (srcCell.CellType == CellType.Formula)
                        try { cell.SetCellFormula(srcCell.CellFormula); } catch (Exception) { }
                    // On a formula cell this keeps the formula and sets its last result.
                    if (value != null) ExcelCell.Write(cell, value);
                }
            }
            for (int c = 0; c <= maxCol; c++)
            {
                target.SetColumnWidth(c, from.GetColumnWidth(c));
                if (from.IsColumnHidden(c)) target.SetColumnHidden(c, true);
            }
            foreach (CellRangeAddress merged in from.MergedRegions) target.AddMergedRegion(merged.Copy());
            return Wrap(target);
        }

        private ExcelWorksheet Wrap(ISheet sheet)
        {
            if (!_wrappers.TryGetValue(sheet, out ExcelWorksheet ws)) _wrappers[sheet] = ws = new ExcelWorksheet(_file, sheet);
            return ws;
        }

        public IEnumerator<ExcelWorksheet> GetEnumerator()
        {
            for (int i = 0; i < Count; i++) yield return this[i];
        }

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class ExcelWorksheet
    {
        private readonly ExcelFile _file;
        internal readonly ISheet Sheet;

        internal ExcelWorksheet(ExcelFile file, ISheet sheet)
        {
            _file = file;
            Sheet = sheet;
            Cells = new ExcelCellCollection(this);
            Rows = new ExcelRowCollection(this);
            Columns = new ExcelColumnCollection(this);
        }

        private int Index => _file.Book.GetSheetIndex(Sheet);

        public string Name => Sheet.SheetName;

        public ExcelCellCollection Cells { get; }
        public ExcelRowCollection Rows { get; }
        public ExcelColumnCollection Columns { get; }

        public SheetVisibility Visibility
        {
            get => _file.Book.IsSheetVeryHidden(Index) ? SheetVisibility.VeryHidden : _file.Book.IsSheetHidden(Index) ? SheetVisibility.Hidden : SheetVisibility.Visible;
            set
            {
                // The active sheet can't be hidden: another visible sheet becomes active first.
                if (value != SheetVisibility.Visible && _file.Book.ActiveSheetIndex == Index)
                    for (int i = 0; i < _file.Book.NumberOfSheets; i++)
                        if (i != Index && !_file.Book.IsSheetHidden(i) && !_file.Book.IsSheetVeryHidden(i))
                        {
                            _file.Book.SetActiveSheet(i);
                            _file.Book.FirstVisibleTab = i;
                            break;
                        }
                if (value != SheetVisibility.Visible) Sheet.IsSelected = false;
                _file.Book.SetSheetHidden(Index, (SheetState)(int)value);
            }
        }

        /// <summary>The range from A1 to the last row and column holding a value; Nothing when the sheet holds none.</summary>
        public CellRange GetUsedCellRange(bool ignoreCellsWithoutValue)
        {
            int lastRow = -1, lastCol = -1;
            foreach (IRow row in Sheet)
                foreach (ICell cell in row.Cells)
                    if (cell.CellType != CellType.Blank || !ignoreCellsWithoutValue)
                    {
                        lastRow = Math.Max(lastRow, row.RowNum);
                        lastCol = Math.Max(lastCol, cell.ColumnIndex);
                    }
            return lastRow < 0 ? null : new CellRange(lastRow, lastCol);
        }

        internal ICell GetCell(int row, int col, bool create)
        {
            IRow r = Sheet.GetRow(row) ?? (create ? Sheet.CreateRow(row) : null);
            return r == null ? null : r.GetCell(col) ?? (create ? r.CreateCell(col) : null);
        }
    }

    public class CellRange
    {
        internal CellRange(int lastRow, int lastColumn)
        {
            LastRowIndex = lastRow;
            LastColumnIndex = lastColumn;
        }

        public int LastRowIndex { get; }
        public int LastColumnIndex { get; }
    }

    public class ExcelCellCollection
    {
        private readonly ExcelWorksheet _sheet;
        internal ExcelCellCollection(ExcelWorksheet sheet) { _sheet = sheet; }
        public ExcelCell this[int row, int column] => new ExcelCell(_sheet, row, column);
    }

    public class ExcelCell
    {
        private readonly ExcelWorksheet _sheet;
        private readonly int _row, _column;
        internal ExcelCell(ExcelWorksheet sheet, int row, int column) { _sheet = sheet; _row = row; _column = column; }

        /// <summary>The value: Nothing, a Double, a String, a Boolean or a Date (a formula gives its last result).</summary>
        public object Value
        {
            get => Read(_sheet.GetCell(_row, _column, false));
            set
            {
                if (value == null && _sheet.GetCell(_row, _column, false) == null) return;
                Write(_sheet.GetCell(_row, _column, true), value);
            }
        }

        public string StringValue => Value is DateTime d ? d.ToString() : Convert.ToString(Value, System.Globalization.CultureInfo.CurrentCulture) ?? "";

        public CellValueType ValueType
        {
            get
            {
                object v = Value;
                return v == null ? CellValueType.Null : v is string ? CellValueType.String : v is bool ? CellValueType.Boolean
                     : v is DateTime ? CellValueType.DateTime : v is ExcelError ? CellValueType.Error : CellValueType.Double;
            }
        }

        public void Clear(ClearOptions options)
        {
            ICell c = _sheet.GetCell(_row, _column, false);
            if (c == null) return;
            if ((options & ClearOptions.Content) != 0) c.SetBlank();
            if ((options & ClearOptions.Format) != 0) c.CellStyle = _sheet.Sheet.Workbook.GetCellStyleAt(0);
        }

        internal static object Read(ICell c)
        {
            if (c == null) return null;
            CellType type = c.CellType == CellType.Formula ? c.CachedFormulaResultType : c.CellType;
            switch (type)
            {
                case CellType.Numeric: return DateUtil.IsCellDateFormatted(c) ? (object)c.DateCellValue : c.NumericCellValue;
                case CellType.String: return c.StringCellValue;
                case CellType.Boolean: return c.BooleanCellValue;
                case CellType.Error: return new ExcelError(c.ErrorCellValue);
                default: return null;
            }
        }

        internal static void Write(ICell c, object value)
        {
            switch (value)
            {
                case null: c.SetBlank(); break;
                case string s: c.SetCellValue(s); break;
                case bool b: c.SetCellValue(b); break;
                case DateTime d: c.SetCellValue(d); break;
                case ExcelError e: c.SetCellErrorValue(e.Code); break;
                default:
                    // Every other number, an int or a decimal included, is stored as a Double and
                    // reads back as one, so ValueType gives Double for it. GemBox keeps the .NET
                    // type that was assigned and would give Int for an int.
                    if (value is IConvertible && !(value is char)) c.SetCellValue(Convert.ToDouble(value, System.Globalization.CultureInfo.InvariantCulture));
                    else c.SetCellValue(value.ToString());
                    break;
            }
        }
    }

    /// <summary>An error value of a cell (#DIV/0!, #N/A ...).</summary>
    public class ExcelError
    {
        internal ExcelError(byte code) { Code = code; }
        internal byte Code { get; }
        public override string ToString() => NPOI.SS.UserModel.FormulaError.ForInt(Code).String;
    }

    public class ExcelRowCollection
    {
        private readonly ExcelWorksheet _sheet;
        internal ExcelRowCollection(ExcelWorksheet sheet) { _sheet = sheet; }
        public ExcelRow this[int index] => new ExcelRow(_sheet, index);
    }

    public class ExcelRow
    {
        private readonly ExcelWorksheet _sheet;
        private readonly int _index;
        internal ExcelRow(ExcelWorksheet sheet, int index) { _sheet = sheet; _index = index; }

        public bool Hidden
        {
            get => _sheet.Sheet.GetRow(_index)?.ZeroHeight ?? false;
            set => (_sheet.Sheet.GetRow(_index) ?? _sheet.Sheet.CreateRow(_index)).ZeroHeight = value;
        }
    }

    public class ExcelColumnCollection
    {
        private readonly ExcelWorksheet _sheet;
        internal ExcelColumnCollection(ExcelWorksheet sheet) { _sheet = sheet; }
        public ExcelColumn this[int index] => new ExcelColumn(_sheet, index);
    }

    public class ExcelColumn
    {
        private readonly ExcelWorksheet _sheet;
        private readonly int _index;
        internal ExcelColumn(ExcelWorksheet sheet, int index) { _sheet = sheet; _index = index; }

        public bool Hidden
        {
            get => _sheet.Sheet.IsColumnHidden(_index);
            set => _sheet.Sheet.SetColumnHidden(_index, value);
        }
    }

    public class DefinedName
    {
        private readonly IName _name;
        internal DefinedName(IName name) { _name = name; }

        public string Name => _name.NameName;

        /// <summary>What the name refers to, as formula text without "=" (a text constant keeps its quotes).</summary>
        public string Value
        {
            get => _name.RefersToFormula ?? "";
            set => _name.RefersToFormula = value;
        }
    }

    public class DefinedNameCollection : IEnumerable<DefinedName>
    {
        private readonly ExcelFile _file;
        internal DefinedNameCollection(ExcelFile file) { _file = file; }

        /// <summary>Adds a name; sheetIndex -1 makes it global to the workbook.</summary>
        public DefinedName AddDefinedName(string name, string refersTo, int sheetIndex)
        {
            IName n = _file.Book.CreateName();
            n.NameName = name;
            if (sheetIndex >= 0) n.SheetIndex = sheetIndex;
            n.RefersToFormula = refersTo;
            return new DefinedName(n);
        }

        public IEnumerator<DefinedName> GetEnumerator() => _file.Book.GetAllNames().Select(n => new DefinedName(n)).ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
