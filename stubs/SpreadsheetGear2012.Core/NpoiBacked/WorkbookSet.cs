// Stands in for SpreadsheetGear: workbook sets and their workbook collections, backed by NPOI workbooks.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using NPOI.SS.UserModel;

namespace SpreadsheetGear.NpoiBacked
{
    public class WorkbookSet : IWorkbookSet
    {
        internal readonly List<Workbook> Books = new List<Workbook>();
        internal readonly Dictionary<string, CustomFunctions.Function> Functions = new Dictionary<string, CustomFunctions.Function>(StringComparer.OrdinalIgnoreCase);
        internal readonly UdfBridge Udf;
        private readonly Workbooks workbooks;
        private int updates;
        private int bookCounter;

        public WorkbookSet(CultureInfo culture)
        {
            Culture = culture;
            Udf = new UdfBridge(this);
            workbooks = new Workbooks(this);
            Calculation = Calculation.Automatic;
            MaxIterations = 100;
            MaxChange = 0.001;
        }

        public IWorkbooks Workbooks => workbooks;
        public CultureInfo Culture { get; }
        public bool BackgroundCalculation { get; set; }
        public bool CalculateBeforeSave { get; set; } = true;
        public Calculation Calculation { get; set; }
        public bool Iteration { get; set; }
        public int MaxIterations { get; set; }
        public double MaxChange { get; set; }
        public ReferenceStyle ReferenceStyle { get; set; }
        public int MaxRows => 1048576;
        public int MaxColumns => 16384;
        public bool HasLock => updates > 0;

        internal string NextBookName() => "Book" + (++bookCounter).ToString(CultureInfo.InvariantCulture);

        public void Add(CustomFunctions.Function function)
        {
            Functions[function.Name] = function;
            foreach (var b in Books) b.Stale();
        }

        /// <summary>
        /// Only a nesting counter is kept here, and HasLock reads it; in SpreadsheetGear,
        /// BeginUpdate takes the workbook set lock that other threads wait on, while this stub
        /// blocks no thread.
        /// </summary>
        public void BeginUpdate() => updates++;
        public void EndUpdate() { if (updates > 0) updates--; }

        public void Calculate()
        {
            foreach (var b in Books.ToArray()) b.CalculateAll();
        }

        /// <summary>
        /// This stub recalculates exactly as Calculate does and rebuilds no dependencies of its
        /// own, whereas SpreadsheetGear rebuilds its dependency trees before a full recalculation.
        /// </summary>
        public void CalculateFullRebuild() => Calculate();

        public void Dispose()
        {
            foreach (var b in Books.ToArray()) b.Close();
        }
    }

    public class Workbooks : IWorkbooks
    {
        private readonly WorkbookSet set;

        internal Workbooks(WorkbookSet set)
        {
            this.set = set;
        }

        public IWorkbook this[int index] => set.Books[index];
        public IWorkbook this[string name] => set.Books.FirstOrDefault(b => string.Equals(b.Name, name, StringComparison.OrdinalIgnoreCase) || string.Equals(b.FullName, name, StringComparison.OrdinalIgnoreCase));
        public int Count => set.Books.Count;
        public IEnumerator GetEnumerator() => set.Books.ToList().GetEnumerator();

        public IWorkbook Add()
        {
            var npoi = new NPOI.XSSF.UserModel.XSSFWorkbook();
            npoi.CreateSheet("Sheet1");
            return new Workbook(set, npoi, set.NextBookName());
        }

        public IWorkbook Open(string filename) => Open(filename, null);

        public IWorkbook Open(string filename, string password)
        {
            var bytes = File.ReadAllBytes(filename);
            return new Workbook(set, Workbook.Load(bytes, password), Path.GetFullPath(filename));
        }

        public IWorkbook OpenFromMemory(byte[] data) => new Workbook(set, Workbook.Load(data, null), set.NextBookName());

        public IWorkbook OpenFromStream(Stream stream)
        {
            var ms = new MemoryStream();
            stream.CopyTo(ms);
            return OpenFromMemory(ms.ToArray());
        }
    }
}
