// Stand-in for Excel as a host program (Microsoft.Office.Interop.Excel, ProgId "Excel.Application").
// There is no COM and no Excel here: the Application keeps the workbooks that the code opens and
// the state it sets, so the calling code runs; nothing is shown and no macro runs.
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ProgId("Excel.Application")]
    public class Application
    {
        public Application() { Workbooks = new Workbooks(this); }

        public bool Visible { get; set; }
        public bool UserControl { get; set; }
        public Workbooks Workbooks { get; }

        /// <summary>Excel would run the named macro; this host has no macro engine, so nothing runs.</summary>
        public object Run(object macro) => null;

        public void Quit()
        {
            foreach (Workbook wb in new List<Workbook>(Workbooks.Items)) wb.Close();
        }
    }

    public class Workbooks
    {
        private readonly Application _app;
        internal readonly List<Workbook> Items = new List<Workbook>();
        internal Workbooks(Application app) { _app = app; }

        /// <summary>Opens a workbook file; a missing file fails as in Excel.</summary>
        public Workbook Open(string filename)
        {
            if (!File.Exists(filename)) throw new FileNotFoundException("Excel cannot find the workbook.", filename);
            var wb = new Workbook(_app, filename);
            Items.Add(wb);
            return wb;
        }
    }

    public class Workbook
    {
        private readonly Application _app;
        internal Workbook(Application app, string fullName) { _app = app; FullName = fullName; Saved = true; }

        public string FullName { get; }
        public bool Saved { get; set; }

        /// <summary>Refreshes external data: this workbook's data is already in its file.</summary>
        public void RefreshAll() { }

        public void Close() => _app.Workbooks.Items.Remove(this);
    }
}
