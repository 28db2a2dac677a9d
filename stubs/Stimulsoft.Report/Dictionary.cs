// Stand-in for Stimulsoft.Report.Dictionary (Stimulsoft.Report.dll): a report's databases, data
// sources, columns and variables, filled from the template, the registered DataSets or an Excel file.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text.RegularExpressions;
using NPOI.SS.UserModel;

namespace Stimulsoft.Report.Dictionary
{
    public class StiDatabase
    {
        public string Name { get; set; }
        public string Alias { get; set; }
    }

    public class StiExcelDatabase : StiDatabase
    {
        /// <summary>The xls or xlsx file whose sheets are the data sources (first row: column names).</summary>
        public string PathData { get; set; }
        public bool FirstRowIsHeader { get; set; } = true;
    }

    public class StiDataColumn
    {
        public StiDataColumn(string name) { Name = name; Alias = name; NameInSource = name; }
        public string Name { get; set; }
        public string Alias { get; set; }
        public string NameInSource { get; set; }
        public string TypeName { get; set; }
    }

    public class StiDataColumnsCollection : List<StiDataColumn>
    {
        public StiDataColumn this[string name] => this.FirstOrDefault(c => string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase));
        public bool Contains(string name) => this[name] != null;
    }

    public class StiDataSource
    {
        public string Name { get; set; }
        public string Alias { get; set; }
        public string NameInSource { get; set; }
        public StiDataColumnsCollection Columns { get; } = new StiDataColumnsCollection();
    }

    public class StiDataTableSource : StiDataSource { }

    /// <summary>A data source computed from another one inside the report.</summary>
    public class StiVirtualSource : StiDataSource { }

    public class StiVariable
    {
        public StiVariable(string name, object value) { Name = name; Alias = name; Value = value; }
        public string Name { get; set; }
        public string Alias { get; set; }
        public string Category { get; set; }
        public object Value { get; set; }
    }

    public class StiDataSourcesCollection : List<StiDataSource>
    {
        public StiDataSource this[string name] => this.FirstOrDefault(d => string.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase));
    }

    public class StiDatabaseCollection : List<StiDatabase>
    {
        public StiDatabase this[string name] => this.FirstOrDefault(d => string.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase));
    }

    public class StiVariablesCollection : List<StiVariable> { }

    public class StiDictionary
    {
        private readonly StiReport _report;
        internal StiDictionary(StiReport report) { _report = report; }

        public StiDatabaseCollection Databases { get; } = new StiDatabaseCollection();
        public StiDataSourcesCollection DataSources { get; } = new StiDataSourcesCollection();
        public StiVariablesCollection Variables { get; } = new StiVariablesCollection();

        internal void Clear()
        {
            Databases.Clear();
            DataSources.Clear();
            Variables.Clear();
        }

        /// <summary>Adds the tables and columns of the registered DataSets and of the Excel databases that the dictionary lacks.</summary>
        public void Synchronize()
        {
            foreach (DataSet set in _report.RegisteredData)
                foreach (DataTable table in set.Tables)
                    Merge(table.TableName, set.DataSetName + "." + table.TableName, table);
            foreach (StiExcelDatabase db in Databases.OfType<StiExcelDatabase>())
                if (!string.IsNullOrEmpty(db.PathData) && System.IO.File.Exists(db.PathData))
                    foreach (DataTable table in ReadExcel(db))
                        Merge(table.TableName, db.Name + "." + table.TableName, table);
        }

        private void Merge(string name, string nameInSource, DataTable table)
        {
            StiDataSource source = DataSources[name];
            if (source == null)
            {
                source = new StiDataTableSource { Name = name, Alias = name, NameInSource = nameInSource };
                DataSources.Add(source);
            }
            foreach (DataColumn col in table.Columns)
                if (!source.Columns.Contains(col.ColumnName))
                    source.Columns.Add(new StiDataColumn(col.ColumnName) { TypeName = col.DataType.FullName });
        }

        /// <summary>The rows of a data source: from a registered DataSet, or from the sheet of an Excel database.</summary>
        internal DataTable GetData(StiDataSource source)
        {
            string[] parts = (source.NameInSource ?? source.Name).Split('.');
            string tableName = parts[parts.Length - 1];
            foreach (DataSet set in _report.RegisteredData)
                if (set.Tables.Contains(tableName)) return set.Tables[tableName];
            StiExcelDatabase db = (parts.Length > 1 ? Databases[parts[0]] : null) as StiExcelDatabase ?? Databases.OfType<StiExcelDatabase>().FirstOrDefault();
            if (db != null && System.IO.File.Exists(db.PathData))
                return ReadExcel(db).FirstOrDefault(t => string.Equals(t.TableName, tableName, StringComparison.OrdinalIgnoreCase));
            return null;
        }

        private static IEnumerable<DataTable> ReadExcel(StiExcelDatabase db)
        {
            var tables = new List<DataTable>();
            using (var stream = new System.IO.FileStream(db.PathData, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite))
            {
                IWorkbook book = WorkbookFactory.Create(stream);
                var formatter = new DataFormatter();
                for (int s = 0; s < book.NumberOfSheets; s++)
                {
                    ISheet sheet = book.GetSheetAt(s);
                    var table = new DataTable(sheet.SheetName);
                    IRow header = sheet.GetRow(sheet.FirstRowNum);
                    if (header == null) { tables.Add(table); continue; }
                    for (int c = 0; c < header.LastCellNum; c++)
                    {
                        string name = db.FirstRowIsHeader ? formatter.FormatCellValue(header.GetCell(c)) : "Column" + (c + 1);
                        if (string.IsNullOrEmpty(name) || table.Columns.Contains(name)) name = "Column" + (c + 1);
                        table.Columns.Add(name, typeof(object));
                    }
                    for (int r = sheet.FirstRowNum + (db.FirstRowIsHeader ? 1 : 0); r <= sheet.LastRowNum; r++)
                    {
                        IRow row = sheet.GetRow(r);
                        if (row == null) continue;
                        DataRow dataRow = table.NewRow();
                        for (int c = 0; c < table.Columns.Count; c++)
                        {
                            ICell cell = row.GetCell(c);
                            if (cell == null) continue;
                            CellType type = cell.CellType == CellType.Formula ? cell.CachedFormulaResultType : cell.CellType;
                            dataRow[c] = type == CellType.Numeric ? (object)cell.NumericCellValue
                                : type == CellType.Boolean ? cell.BooleanCellValue
                                : (object)cell.StringCellValue;
                        }
                        table.Rows.Add(dataRow);
                    }
                    tables.Add(table);
                }
            }
            return tables;
        }
    }

    public static class StiDataSourceHelper
    {
        /// <summary>
        /// The data sources that the report's pages use, each with a table of the fields used
        /// (keys: data source name, then field name). Fields are read from the expressions
        /// "Source.Field" in the template, a column with spaces being written with underscores.
        /// </summary>
        public static Hashtable GetUsedDataSourcesNames(StiReport report)
        {
            var result = new Hashtable();
            foreach (StiDataSource ds in report.Dictionary.DataSources)
            {
                var fields = new Hashtable();
                foreach (string source in new[] { ds.Name, ds.Alias }.Where(n => !string.IsNullOrEmpty(n)).Distinct(StringComparer.OrdinalIgnoreCase))
                {
                    foreach (Match m in Regex.Matches(report.PagesText, @"(?<![\w.])" + Regex.Escape(Identifier(source)) + @"\.(\w+)", RegexOptions.IgnoreCase))
                    {
                        string used = m.Groups[1].Value;
                        StiDataColumn col = ds.Columns.FirstOrDefault(c => string.Equals(Identifier(c.Name), used, StringComparison.OrdinalIgnoreCase)
                                                                        || string.Equals(Identifier(c.Alias ?? ""), used, StringComparison.OrdinalIgnoreCase));
                        string field = col?.Name ?? used;
                        if (!fields.ContainsKey(field)) fields.Add(field, field);
                    }
                }
                if (fields.Count > 0 && !result.ContainsKey(ds.Name)) result.Add(ds.Name, fields);
            }
            return result;
        }

        private static string Identifier(string name) => Regex.Replace(name, @"[^\w]", "_");
    }
}
