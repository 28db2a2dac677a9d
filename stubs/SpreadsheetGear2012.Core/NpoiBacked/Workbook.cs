// Stands in for SpreadsheetGear: a workbook, handing on to an NPOI HSSF (xls) or XSSF (xlsx) workbook.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using NPOI.HSSF.UserModel;
using NPOI.POIFS.Crypt;
using NPOI.POIFS.FileSystem;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;
using NIWorkbook = NPOI.SS.UserModel.IWorkbook;

namespace SpreadsheetGear.NpoiBacked
{
    public class Workbook : IWorkbook
    {
        internal readonly WorkbookSet Set;
        internal NIWorkbook Npoi;
        internal readonly List<Worksheet> SheetList = new List<Worksheet>();
        internal Styles Styles;
        private IFormulaEvaluator evaluator;
        private bool stale = true;
        private string fullName;
        private Worksheet active;
        private string structurePassword;
        private readonly WorksheetCollection worksheets;
        private readonly NameCollection names;
        private readonly WorkbookWindowInfo windowInfo = new WorkbookWindowInfo();

        // In memory a workbook is always xlsx-shaped (as many rows and columns as xlsx holds); xls is read and written by conversion.
        internal Workbook(WorkbookSet set, NIWorkbook npoi, string fullName) : this(set, npoi, fullName, false)
        {
        }

        private Workbook(WorkbookSet set, NIWorkbook npoi, string fullName, bool raw)
        {
            Set = set;
            this.fullName = fullName;
            worksheets = new WorksheetCollection(this);
            names = new NameCollection(this, null);
            if (npoi is HSSFWorkbook && !raw)
            {
                var source = new Workbook(set, npoi, null, true);
                Attach(new XSSFWorkbook());
                Converter.CopyWorkbook(source, this);
                Attach(Npoi);
            }
            else Attach(npoi);
            if (!raw) ReadShapes(npoi, this);
            IsModified = false;
            if (!raw) set.Books.Add(this);
        }

        internal static Workbook Raw(WorkbookSet set, NIWorkbook npoi) => new Workbook(set, npoi, null, true);

        internal byte[] Snapshot()
        {
            var ms = new MemoryStream();
            Npoi.Write(ms, true);
            return ms.ToArray();
        }

        internal void Restore(byte[] data)
        {
            var keep = active;
            Attach(new XSSFWorkbook(new MemoryStream(data)));
            if (keep != null && SheetList.Contains(keep)) active = keep;
            Changed();
        }

        internal bool IsXls => Npoi is HSSFWorkbook;
        internal int MaxRow => IsXls ? 65535 : 1048575;
        internal int MaxCol => IsXls ? 255 : 16383;

        internal void Attach(NIWorkbook npoi)
        {
            Npoi = npoi;
            Npoi.AddToolPack(Set.Udf);
            Styles = new Styles(this);
            evaluator = null;
            Rebind();
            int a = Npoi.NumberOfSheets > 0 ? Math.Min(Npoi.ActiveSheetIndex, Npoi.NumberOfSheets - 1) : -1;
            active = a >= 0 ? SheetList[a] : null;
        }

        internal void Rebind()
        {
            var old = SheetList.ToList();
            SheetList.Clear();
            for (int i = 0; i < Npoi.NumberOfSheets; i++)
            {
                var ns = Npoi.GetSheetAt(i);
                var w = old.FirstOrDefault(o => o.Npoi == ns) ?? (i < old.Count && !SheetList.Contains(old[i]) && old.Count == Npoi.NumberOfSheets ? old[i] : null) ?? new Worksheet(this);
                w.Npoi = ns;
                SheetList.Add(w);
            }
            if (active != null && !SheetList.Contains(active)) active = SheetList.FirstOrDefault();
        }

        internal IFormulaEvaluator Evaluator
        {
            get
            {
                if (evaluator == null)
                {
                    evaluator = IsXls
                        ? (IFormulaEvaluator)HSSFFormulaEvaluator.Create((HSSFWorkbook)Npoi, null, Set.Udf)
                        : XSSFFormulaEvaluator.Create((XSSFWorkbook)Npoi, null, Set.Udf);
                    evaluator.IgnoreMissingWorkbooks = true;
                    stale = false;
                }
                if (stale) { evaluator.ClearAllCachedResultValues(); stale = false; }
                return evaluator;
            }
        }

        internal void Stale() { stale = true; }

        internal void Changed()
        {
            stale = true;
            IsModified = true;
            ViewChanged?.Invoke(this, EventArgs.Empty);
        }

        // Raised for a view of the workbook: values, the active sheet, a selection or scrolling changed.
        internal event EventHandler ViewChanged;
        internal void RaiseView() => ViewChanged?.Invoke(this, EventArgs.Empty);

        // One cell's value or formula changed: only what depends on it is worked out again.
        internal void Changed(ICell cell, bool formula = false)
        {
            IsModified = true;
            ViewChanged?.Invoke(this, EventArgs.Empty);
            if (evaluator == null || stale) return;
            try
            {
                if (formula) evaluator.NotifySetFormula(cell);
                else evaluator.NotifyUpdateCell(cell);
            }
            catch (Exception)
            {
                stale = true;
            }
        }

        internal bool AutoCalc => Set.Calculation == Calculation.Automatic;

        private static readonly int Circular = NPOI.SS.Formula.Eval.ErrorEval.CIRCULAR_REF_ERROR.ErrorCode;

        // Evaluates a formula cell and keeps its result in the cell; an unsupported formula, or one caught in a
        // circular reference, keeps its previous result (iterative calculation gives those their values).
        internal bool EvaluateCell(ICell cell)
        {
            try
            {
                var v = Evaluator.Evaluate(cell);
                if (v != null && v.CellType == CellType.Error && v.ErrorValue == Circular) return false;
                Evaluator.EvaluateFormulaCell(cell);
            }
            catch (Exception)
            {
                // a function that neither NPOI nor the workbook set knows gives #NAME?, as in the file's own program
                try { if (cell.CellType == CellType.Formula && !EvaluateWrittenOut(cell)) cell.SetCellErrorValue(29); } catch (Exception) { }
            }
            return true;
        }

        private static readonly System.Text.RegularExpressions.Regex LoneCall = new System.Text.RegularExpressions.Regex(@"^\s*[A-Za-z][\w.]*\(\s*\)\s*$");

        // NPOI evaluates no name that stands for a lone function call (=NA(), =TODAY()): the formula with such names
        // written out in brackets, or null when it holds none.
        internal string WithLoneCallNames(string formula)
        {
            string result = formula;
            foreach (var n in Npoi.GetAllNames())
            {
                string f = n.RefersToFormula;
                if (f == null || n.IsFunctionName || !LoneCall.IsMatch(f)) continue;
                result = System.Text.RegularExpressions.Regex.Replace(result, @"(?<![\w.!$'""])" + System.Text.RegularExpressions.Regex.Escape(n.NameName) + @"(?![\w.(!])",
                    "(" + f.Trim() + ")", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            }
            return result == formula ? null : result;
        }

        // Works out a formula cell with such names written out; the cell keeps its own formula and takes that result.
        private bool EvaluateWrittenOut(ICell cell)
        {
            string formula = cell.CellFormula, written = WithLoneCallNames(formula);
            if (written == null) return false;
            cell.SetCellFormula(written);
            Evaluator.NotifySetFormula(cell);
            var v = Evaluator.Evaluate(cell);
            cell.SetCellFormula(formula);
            Evaluator.NotifySetFormula(cell);
            switch (v?.CellType)
            {
                case CellType.Numeric: cell.SetCellValue(v.NumberValue); break;
                case CellType.String: cell.SetCellValue(v.StringValue); break;
                case CellType.Boolean: cell.SetCellValue(v.BooleanValue); break;
                case CellType.Error: cell.SetCellErrorValue((byte)v.ErrorValue); break;
            }
            return true;
        }

        internal void CalculateAll()
        {
            stale = true;
            var circular = new List<(Worksheet ws, ICell cell)>();
            foreach (var ws in SheetList)
                foreach (IRow row in ws.Npoi)
                    foreach (var cell in row.Cells)
                        if (cell.CellType == CellType.Formula && !EvaluateCell(cell)) circular.Add((ws, cell));
            if (circular.Count > 0 && Set.Iteration) Iterate(circular);
        }

        // Iterative calculation: each cell of a circular chain is worked out in turn from the current values of the
        // others, until no value moves by more than MaxChange or MaxIterations passes are done.
        private void Iterate(List<(Worksheet ws, ICell cell)> cells)
        {
            var current = new Dictionary<(Worksheet, int, int), object>();
            foreach (var (ws, cell) in cells)
                current[(ws, cell.RowIndex, cell.ColumnIndex)] = cell.CachedFormulaResultType == CellType.Numeric ? (object)cell.NumericCellValue : 0.0;
            var scratch = new Dictionary<Worksheet, (IRow row, ICell cell, bool newRow)>();
            (IRow, ICell, bool) Scratch(Worksheet ws)
            {
                if (scratch.TryGetValue(ws, out var x)) return x;
                bool newRow = ws.Npoi.GetRow(MaxRow) == null;
                var row = ws.Npoi.GetRow(MaxRow) ?? ws.Npoi.CreateRow(MaxRow);
                x = (row, row.CreateCell(MaxCol), newRow);
                scratch[ws] = x;
                return x;
            }
            for (int pass = 0; pass < Math.Max(1, Set.MaxIterations); pass++)
            {
                double change = 0;
                foreach (var (ws, cell) in cells)
                {
                    string f = Refs.TransformA1Text(cell.CellFormula, t =>
                    {
                        if (t.InRange || !t.HasRow || !t.HasCol) return Refs.Render(t);
                        var target = t.Sheet == null ? ws : SheetByName(t.Sheet.Trim('\''));
                        if (target != null && current.TryGetValue((target, t.Row, t.Col), out var v))
                            return v is double d ? "(" + d.ToString("R", System.Globalization.CultureInfo.InvariantCulture) + ")" : v is string s ? "\"" + s.Replace("\"", "\"\"") + "\"" : v is bool b ? (b ? "TRUE" : "FALSE") : "0";
                        return Refs.Render(t);
                    });
                    object result;
                    try { result = ws.EvaluateIn(Scratch(ws).Item2, f); }
                    catch (Exception) { result = ValueError.Value; }
                    var key = (ws, cell.RowIndex, cell.ColumnIndex);
                    if (result is double nd && current[key] is double od) change = Math.Max(change, Math.Abs(nd - od));
                    else if (!Equals(result, current[key])) change = double.MaxValue;
                    current[key] = result;
                }
                if (change <= Set.MaxChange) break;
            }
            foreach (var x in scratch)
            {
                x.Value.row.RemoveCell(x.Value.cell);
                if (x.Value.newRow) x.Key.Npoi.RemoveRow(x.Value.row);
            }
            foreach (var (ws, cell) in cells)
            {
                switch (current[(ws, cell.RowIndex, cell.ColumnIndex)])
                {
                    case double d: cell.SetCellValue(d); break;
                    case string s: cell.SetCellValue(s); break;
                    case bool b: cell.SetCellValue(b); break;
                    case ValueError e: cell.SetCellErrorValue(Worksheet.CodeOf(e)); break;
                }
            }
            stale = true;
        }

        public IWorkbookSet WorkbookSet => Set;
        public IWorksheets Worksheets => worksheets;
        public ISheets Sheets => worksheets;
        public INames Names => names;
        public IWorkbookWindowInfo WindowInfo => windowInfo;

        public IWorksheet ActiveWorksheet
        {
            get => active ?? SheetList.FirstOrDefault();
            set
            {
                if (value is Worksheet w && SheetList.Contains(w))
                {
                    active = w;
                    try { Npoi.SetActiveSheet(SheetList.IndexOf(w)); } catch (Exception) { }
                    RaiseView();
                }
            }
        }

        public string FullName
        {
            get => fullName;
            set => fullName = value;
        }

        /// <summary>
        /// A workbook with no file name gives an empty name in this stub, unlike SpreadsheetGear,
        /// which names a new workbook as Excel does, such as Book1.
        /// </summary>
        public string Name => Path.GetFileName(fullName ?? "");
        public bool IsModified { get; set; }

        public void Protect(string password, bool structure, bool windows)
        {
            structurePassword = password ?? "";
            if (Npoi is XSSFWorkbook x)
            {
                if (structure) x.LockStructure();
                if (windows) x.LockWindows();
            }
        }

        public void Unprotect(string password)
        {
            if (!string.IsNullOrEmpty(structurePassword) && password != structurePassword) throw new InvalidOperationException("The password is not correct.");
            structurePassword = null;
            if (Npoi is XSSFWorkbook x)
            {
                x.UnlockStructure();
                x.UnlockWindows();
            }
        }

        public void Save()
        {
            var format = string.Equals(Path.GetExtension(fullName), ".xls", StringComparison.OrdinalIgnoreCase) ? FileFormat.Excel8 : FileFormat.OpenXMLWorkbook;
            SaveAs(fullName, format);
        }

        public void SaveAs(string filename, FileFormat fileFormat) => SaveAs(filename, fileFormat, null);

        public void SaveAs(string filename, FileFormat fileFormat, string password)
        {
            File.WriteAllBytes(filename, ToBytes(fileFormat, password));
            fullName = Path.GetFullPath(filename);
            IsModified = false;
        }

        public byte[] SaveToMemory(FileFormat fileFormat) => ToBytes(fileFormat, null);

        public void Close()
        {
            Set.Books.Remove(this);
        }

        private const string ShapesProperty = "FormControls:";

        // Form controls have no place in NPOI's model; they travel as custom document properties, one per sheet.
        private void WriteShapes(NIWorkbook target)
        {
            var data = SheetList.Select(w => (w.Name, ((ShapeCollection)w.Shapes).Serialize())).Where(x => x.Item2 != "").ToList();
            if (target is XSSFWorkbook x)
            {
                var list = x.GetProperties().CustomProperties.GetUnderlyingProperties().GetPropertyList();
                list.RemoveAll(p => p.name != null && p.name.StartsWith(ShapesProperty, StringComparison.Ordinal));
                foreach (var (name, text) in data) x.GetProperties().CustomProperties.AddProperty(ShapesProperty + name, text);
            }
            else if (target is HSSFWorkbook h && data.Count > 0)
            {
                if (h.DocumentSummaryInformation == null) h.CreateInformationProperties();
                var cp = h.DocumentSummaryInformation.CustomProperties ?? new NPOI.HPSF.CustomProperties();
                foreach (var (name, text) in data) cp.Put(ShapesProperty + name, text);
                h.DocumentSummaryInformation.CustomProperties = cp;
            }
        }

        private static void ReadShapes(NIWorkbook source, Workbook into)
        {
            var found = new List<(string sheet, string text)>();
            try
            {
                if (source is XSSFWorkbook x)
                {
                    foreach (var p in x.GetProperties().CustomProperties.GetUnderlyingProperties().GetPropertyList())
                        if (p.name != null && p.name.StartsWith(ShapesProperty, StringComparison.Ordinal) && p.Item is string text) found.Add((p.name.Substring(ShapesProperty.Length), text));
                }
                else if (source is HSSFWorkbook h && h.DocumentSummaryInformation?.CustomProperties != null)
                {
                    var cp = h.DocumentSummaryInformation.CustomProperties;
                    foreach (var n in cp.NameSet())
                        if (n is string name && name.StartsWith(ShapesProperty, StringComparison.Ordinal)) found.Add((name.Substring(ShapesProperty.Length), cp[name] as string));
                }
            }
            catch (Exception)
            {
            }
            foreach (var (sheet, text) in found)
            {
                var ws = into.SheetByName(sheet);
                if (ws != null) ((ShapeCollection)ws.Shapes).Deserialize(text);
            }
        }

        internal static NIWorkbook Load(byte[] bytes, string password)
        {
            // an unencrypted xls is read whole, document properties included
            if (string.IsNullOrEmpty(password) && bytes.Length > 8 && bytes[0] == 0xD0 && bytes[1] == 0xCF)
            {
                try { return new HSSFWorkbook(new MemoryStream(bytes)); }
                catch (Exception) { }
            }
            return WorkbookFactory.Create(new MemoryStream(bytes), password, false);
        }

        internal byte[] ToBytes(FileFormat format, string password)
        {
            if (Set.CalculateBeforeSave && AutoCalc) CalculateAll();
            bool wantXls = format == FileFormat.Excel8;
            var source = Npoi;
            if (wantXls != IsXls)
            {
                var copy = Raw(Set, wantXls ? (NIWorkbook)new HSSFWorkbook() : new XSSFWorkbook());
                Converter.CopyWorkbook(this, copy);
                source = copy.Npoi;
            }
            WriteShapes(source);
            var ms = new MemoryStream();
            source.Write(ms, true);
            if (!string.IsNullOrEmpty(password) && source is XSSFWorkbook) return Encryption.Encrypt(ms.ToArray(), password);
            return ms.ToArray();
        }

        internal Worksheet SheetByName(string name) => SheetList.FirstOrDefault(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase));

        internal string UniqueSheetName(string basis)
        {
            if (SheetByName(basis) == null) return basis;
            for (int i = 2; ; i++)
            {
                string n = basis + " (" + i + ")";
                if (n.Length > 31) n = basis.Substring(0, Math.Max(1, 31 - (" (" + i + ")").Length)) + " (" + i + ")";
                if (SheetByName(n) == null) return n;
            }
        }

        internal Worksheet AddSheet(int position, string name = null)
        {
            if (name == null)
            {
                int i = SheetList.Count + 1;
                while (SheetByName("Sheet" + i) != null) i++;
                name = "Sheet" + i;
            }
            var ns = Npoi.CreateSheet(name);
            Npoi.SetSheetOrder(ns.SheetName, Math.Max(0, Math.Min(position, Npoi.NumberOfSheets - 1)));
            Rebind();
            Changed();
            return SheetList.First(s => s.Npoi == ns);
        }
    }

    public class WorksheetCollection : IWorksheets, ISheets
    {
        private readonly Workbook book;

        internal WorksheetCollection(Workbook book)
        {
            this.book = book;
        }

        public IWorksheet this[int index] => index >= 0 && index < book.SheetList.Count ? book.SheetList[index] : throw new IndexOutOfRangeException();
        public IWorksheet this[string name] => book.SheetByName(name);
        ISheet ISheets.this[int index] => this[index];
        ISheet ISheets.this[string name] => this[name];
        public int Count => book.SheetList.Count;
        public IEnumerator GetEnumerator() => book.SheetList.ToList().GetEnumerator();
        public IWorksheet Add() => book.AddSheet(book.SheetList.Count);
        public IWorksheet AddAfter(ISheet after) => book.AddSheet(after.Index + 1);
        public IWorksheet AddBefore(ISheet before) => book.AddSheet(before.Index);
        public void Protect(string password) { foreach (var s in book.SheetList) s.Protect(password); }
        public void Unprotect(string password) { foreach (var s in book.SheetList) s.Unprotect(password); }
    }

    public class WorkbookWindowInfo : IWorkbookWindowInfo
    {
        public bool DisplayHorizontalScrollBar { get; set; } = true;
        public bool DisplayVerticalScrollBar { get; set; } = true;
        public bool DisplayWorkbookTabs { get; set; } = true;
    }

    // Workbook and worksheet names (a worksheet's collection holds the names scoped to it).
    public class NameCollection : INames
    {
        private readonly Workbook book;
        private readonly Worksheet scope;

        internal NameCollection(Workbook book, Worksheet scope)
        {
            this.book = book;
            this.scope = scope;
        }

        private IEnumerable<NPOI.SS.UserModel.IName> All()
        {
            var all = book.Npoi.GetAllNames().Where(n => !n.NameName.StartsWith("_xlnm.", StringComparison.Ordinal) && !n.IsFunctionName);
            if (scope != null) all = all.Where(n => n.SheetIndex == scope.Index);
            return all.ToList();
        }

        internal NPOI.SS.UserModel.IName Find(string name)
        {
            int sheetIndex = scope?.Index ?? -1;
            int bang = name.LastIndexOf('!');
            if (bang > 0)
            {
                var sh = book.SheetByName(name.Substring(0, bang).Trim('\''));
                if (sh == null) return null;
                sheetIndex = sh.Index;
                name = name.Substring(bang + 1);
            }
            var list = All().Where(n => string.Equals(n.NameName, name, StringComparison.OrdinalIgnoreCase)).ToList();
            return list.FirstOrDefault(n => n.SheetIndex == sheetIndex) ?? (bang > 0 ? null : list.FirstOrDefault());
        }

        public SpreadsheetGear.IName this[string name] { get { var n = Find(name); return n == null ? null : new DefinedName(book, n); } }
        public SpreadsheetGear.IName this[int index] => new DefinedName(book, All().ElementAt(index));
        public int Count => All().Count();
        public IEnumerator GetEnumerator() => All().Select(n => (SpreadsheetGear.IName)new DefinedName(book, n)).ToList().GetEnumerator();
        public bool Contains(SpreadsheetGear.IName name) => name is DefinedName n && All().Contains(n.Npoi);

        public SpreadsheetGear.IName Add(string name, string refersTo)
        {
            int sheetIndex = scope?.Index ?? -1;
            var existing = All().FirstOrDefault(n => n.SheetIndex == sheetIndex && string.Equals(n.NameName, name, StringComparison.OrdinalIgnoreCase));
            var nn = existing ?? book.Npoi.CreateName();
            if (existing == null)
            {
                if (sheetIndex >= 0) nn.SheetIndex = sheetIndex;
                nn.NameName = name;
            }
            var result = new DefinedName(book, nn);
            result.RefersTo = refersTo;
            book.Changed();
            return result;
        }
    }

    public class DefinedName : SpreadsheetGear.IName
    {
        private readonly Workbook book;
        internal readonly NPOI.SS.UserModel.IName Npoi;

        internal DefinedName(Workbook book, NPOI.SS.UserModel.IName npoi)
        {
            this.book = book;
            Npoi = npoi;
        }

        public string Name { get => Npoi.NameName; set => Npoi.NameName = value; }

        public string RefersTo
        {
            get => "=" + Refs.LocalizeFormula(Npoi.RefersToFormula ?? "", book.Set.Culture);
            set
            {
                string f = Refs.DelocalizeFormula((value ?? "").Trim(), book.Set.Culture);
                if (f.StartsWith("=")) f = f.Substring(1);
                if (f == "") f = "\"\"";
                try { Npoi.RefersToFormula = f; }
                catch (Exception)
                {
                    Npoi.RefersToFormula = "\"" + f.Replace("\"", "\"\"") + "\"";
                }
                book.Changed();
            }
        }

        public IRange RefersToRange
        {
            get
            {
                string f = Npoi.RefersToFormula;
                if (f == null) return null;
                if (!Refs.TryParseArea(f, book.MaxRow, book.MaxCol, out var sheet, out var r1, out var c1, out var r2, out var c2)) return null;
                var ws = sheet != null ? book.SheetByName(sheet) : (Npoi.SheetIndex >= 0 && Npoi.SheetIndex < book.SheetList.Count ? book.SheetList[Npoi.SheetIndex] : null);
                return ws == null ? null : new CellRange(ws, r1, c1, r2, c2);
            }
        }

        public void Delete()
        {
            book.Npoi.RemoveName(Npoi);
            book.Changed();
        }

        public override bool Equals(object obj) => obj is DefinedName n && n.Npoi == Npoi;
        public override int GetHashCode() => Npoi.GetHashCode();
    }
}
