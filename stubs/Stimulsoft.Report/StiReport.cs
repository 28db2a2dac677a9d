// Stand-in for Stimulsoft.Report.StiReport (Stimulsoft.Report.dll). It reads a .mrt template (XML
// or JSON) for its dictionary (databases, data sources and columns, variables) and the fields its
// pages use, binds data from RegData or an Excel database, and shows the data in a plain viewer
// window and the dictionary in a plain designer window. It has no report engine and lays out no page.
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Web.Script.Serialization;
using System.Windows.Forms;
using System.Xml.Linq;
using Stimulsoft.Report.Dictionary;

namespace Stimulsoft.Report
{
    public enum StiReportLanguageType { CSharp = 0, VB = 1, JS = 2 }

    public static class StiOptions
    {
        public static class Localization
        {
            /// <summary>The designer's language file: the plain designer window has no texts to translate.</summary>
            public static void Load(string path)
            {
                // Only the file's existence is checked and its contents are never read, unlike
                // Stimulsoft, which loads the file's texts to localize the designer and viewer.
                if (!File.Exists(path)) throw new FileNotFoundException("Localization file not found.", path);
            }
        }

        public static class Export { }
    }

    public class StiReport : IDisposable
    {
        internal readonly List<DataSet> RegisteredData = new List<DataSet>();

        public StiReport() { Dictionary = new StiDictionary(this); }

        public StiReportLanguageType ScriptLanguage { get; set; } = StiReportLanguageType.CSharp;
        public StiDictionary Dictionary { get; }
        private string ReportName { get; set; } = "Report";
        /// <summary>The template's text outside its dictionary: the pages whose expressions name fields.</summary>
        internal string PagesText { get; private set; } = "";

        public void Load(string path)
        {
            string text = File.ReadAllText(path);
            Dictionary.Clear();
            if (text.TrimStart().StartsWith("{")) LoadJson(text); else LoadXml(text);
            ReportName = Path.GetFileNameWithoutExtension(path);
        }

        private void LoadXml(string text)
        {
            XDocument doc = XDocument.Parse(text);
            XElement dict = doc.Root?.Element("Dictionary");
            if (dict != null)
            {
                foreach (XElement db in ListItems(dict, "Databases"))
                {
                    string type = (string)db.Attribute("type") ?? "";
                    StiDatabase database = type.Contains("ExcelDatabase") ? new StiExcelDatabase { PathData = (string)db.Element("PathData") } : new StiDatabase();
                    database.Name = (string)db.Element("Name") ?? db.Name.LocalName;
                    database.Alias = (string)db.Element("Alias") ?? database.Name;
                    Dictionary.Databases.Add(database);
                }
                foreach (XElement ds in ListItems(dict, "DataSources"))
                {
                    string type = (string)ds.Attribute("type") ?? "";
                    StiDataSource source = type.Contains("VirtualSource") ? new StiVirtualSource() : (StiDataSource)new StiDataTableSource();
                    source.Name = (string)ds.Element("Name") ?? ds.Name.LocalName;
                    source.Alias = (string)ds.Element("Alias") ?? source.Name;
                    source.NameInSource = (string)ds.Element("NameInSource") ?? source.Name;
                    foreach (XElement col in ListItems(ds, "Columns"))
                        source.Columns.Add(ParseColumn(col));
                    Dictionary.DataSources.Add(source);
                }
                foreach (XElement v in ListItems(dict, "Variables"))
                {
                    // Short form: category,name,alias,description,type,value,...
                    string[] p = v.Value.Split(',');
                    if (p.Length >= 6) Dictionary.Variables.Add(new StiVariable(p[1], p[5]) { Alias = p[2], Category = p[0] });
                    else if (v.Element("Name") != null) Dictionary.Variables.Add(new StiVariable((string)v.Element("Name"), (string)v.Element("Value")));
                }
                dict.Remove();
            }
            PagesText = doc.ToString();
        }

        private static IEnumerable<XElement> ListItems(XElement parent, string listName) =>
            parent.Element(listName)?.Elements() ?? Enumerable.Empty<XElement>();

        private static StiDataColumn ParseColumn(XElement col)
        {
            if (col.Name.LocalName == "value")
            {
                // "name,type", or "ORIGINAL,name,alias,..." for a column that keeps its source name.
                string[] p = col.Value.Split(',');
                string name = p[0] == "ORIGINAL" && p.Length > 1 ? p[1] : p[0];
                return new StiDataColumn(name) { TypeName = p.Length > 1 ? p[p.Length - 1] : "System.String" };
            }
            string n = (string)col.Element("Name") ?? col.Name.LocalName;
            return new StiDataColumn(n) { Alias = (string)col.Element("Alias") ?? n, NameInSource = (string)col.Element("NameInSource") ?? n };
        }

        private void LoadJson(string text)
        {
            var json = new JavaScriptSerializer { MaxJsonLength = int.MaxValue }.DeserializeObject(text) as Dictionary<string, object>;
            if (json != null && json.TryGetValue("Dictionary", out object d) && d is Dictionary<string, object> dict)
            {
                foreach (var db in JsonItems(dict, "Databases"))
                {
                    StiDatabase database = Str(db, "Ident").Contains("ExcelDatabase") ? new StiExcelDatabase { PathData = Str(db, "PathData") } : new StiDatabase();
                    database.Name = Str(db, "Name");
                    database.Alias = Str(db, "Alias") ?? database.Name;
                    Dictionary.Databases.Add(database);
                }
                foreach (var ds in JsonItems(dict, "DataSources"))
                {
                    StiDataSource source = Str(ds, "Ident").Contains("VirtualSource") ? new StiVirtualSource() : (StiDataSource)new StiDataTableSource();
                    source.Name = Str(ds, "Name");
                    source.Alias = Str(ds, "Alias") ?? source.Name;
                    source.NameInSource = Str(ds, "NameInSource") ?? source.Name;
                    foreach (var col in JsonItems(ds, "Columns"))
                        source.Columns.Add(new StiDataColumn(Str(col, "Name")) { Alias = Str(col, "Alias"), NameInSource = Str(col, "NameInSource"), TypeName = Str(col, "Type") });
                    Dictionary.DataSources.Add(source);
                }
                foreach (var v in JsonItems(dict, "Variables"))
                    Dictionary.Variables.Add(new StiVariable(Str(v, "Name"), Str(v, "Value")) { Alias = Str(v, "Alias"), Category = Str(v, "Category") });
                json.Remove("Dictionary");
            }
            PagesText = new JavaScriptSerializer { MaxJsonLength = int.MaxValue }.Serialize(json);
        }

        private static IEnumerable<Dictionary<string, object>> JsonItems(Dictionary<string, object> parent, string listName) =>
            parent.TryGetValue(listName, out object list) && list is Dictionary<string, object> items
                ? items.Values.OfType<Dictionary<string, object>>()
                : Enumerable.Empty<Dictionary<string, object>>();

        private static string Str(Dictionary<string, object> o, string key) => o.TryGetValue(key, out object v) && v != null ? v.ToString() : (key == "Ident" ? "" : null);

        public void RegData(DataSet dataSet) => RegisteredData.Add(dataSet);

        /// <summary>The viewer: the report's data sources as tables in a window (no page is laid out).</summary>
        public void Show()
        {
            var form = new Form { Text = ReportName, Width = 900, Height = 600, StartPosition = FormStartPosition.CenterScreen };
            var tabs = new TabControl { Dock = DockStyle.Fill };
            foreach (StiDataSource ds in Dictionary.DataSources)
            {
                var page = new TabPage(ds.Alias ?? ds.Name);
                page.Controls.Add(new DataGridView { Dock = DockStyle.Fill, ReadOnly = true, DataSource = Dictionary.GetData(ds) });
                tabs.TabPages.Add(page);
            }
            form.Controls.Add(tabs);
            form.Show();
        }

        /// <summary>The designer: the report's dictionary (databases, data sources with columns, variables) in a window.</summary>
        public void Design(bool dialogWindow)
        {
            var form = new Form { Text = "Report designer - " + ReportName, Width = 500, Height = 600, StartPosition = FormStartPosition.CenterScreen };
            var tree = new TreeView { Dock = DockStyle.Fill };
            TreeNode dbs = tree.Nodes.Add("Databases");
            foreach (StiDatabase db in Dictionary.Databases)
                dbs.Nodes.Add(db is StiExcelDatabase x ? db.Name + " (" + x.PathData + ")" : db.Name);
            TreeNode sources = tree.Nodes.Add("Data sources");
            foreach (StiDataSource ds in Dictionary.DataSources)
            {
                TreeNode n = sources.Nodes.Add(ds.Name);
                foreach (StiDataColumn c in ds.Columns) n.Nodes.Add(c.Name);
            }
            TreeNode vars = tree.Nodes.Add("Variables");
            foreach (StiVariable v in Dictionary.Variables) vars.Nodes.Add(v.Name + " = " + v.Value);
            tree.ExpandAll();
            form.Controls.Add(tree);
            if (dialogWindow) form.ShowDialog(); else form.Show();
        }

        /// <summary>
        /// Dispose does nothing in this stub, unlike Stimulsoft's StiReport, whose Dispose frees
        /// the report's resources.
        /// </summary>
        public void Dispose() { }
    }
}
