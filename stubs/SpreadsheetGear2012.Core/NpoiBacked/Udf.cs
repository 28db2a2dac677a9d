// Stands in for SpreadsheetGear: runs the project's custom functions (CustomFunctions.Function) from NPOI's formula evaluator.
using System;
using System.Globalization;
using NPOI.SS.Formula;
using NPOI.SS.Formula.Eval;
using NPOI.SS.Formula.Functions;
using NPOI.SS.Formula.UDF;
using CF = SpreadsheetGear.CustomFunctions;

namespace SpreadsheetGear.NpoiBacked
{
    internal sealed class UdfBridge : UDFFinder
    {
        private readonly WorkbookSet set;

        public UdfBridge(WorkbookSet set)
        {
            this.set = set;
        }

        public override FreeRefFunction FindFunction(string name)
        {
            if (name == null) return null;
            if (name.StartsWith("_xll.", StringComparison.OrdinalIgnoreCase)) name = name.Substring(5);
            return set.Functions.TryGetValue(name, out var f) ? new Adapter(f, set.Culture) : null;
        }

        private sealed class Adapter : FreeRefFunction
        {
            private readonly CF.Function function;
            private readonly CultureInfo culture;

            public Adapter(CF.Function function, CultureInfo culture)
            {
                this.function = function;
                this.culture = culture;
            }

            public ValueEval Evaluate(ValueEval[] args, OperationEvaluationContext ec)
            {
                var result = new Result();
                try
                {
                    function.Evaluate(new Arguments(args, ec, culture), result);
                }
                catch (Exception)
                {
                    return ErrorEval.VALUE_INVALID;
                }
                return result.ToEval(ec);
            }
        }

        private sealed class Arguments : CF.IArguments
        {
            private readonly ValueEval[] args;
            private readonly OperationEvaluationContext ec;
            private readonly CultureInfo culture;

            public Arguments(ValueEval[] args, OperationEvaluationContext ec, CultureInfo culture)
            {
                this.args = args;
                this.ec = ec;
                this.culture = culture;
            }

            public int Count => args.Length;

            private ValueEval Single(int index)
            {
                if (index < 0 || index >= args.Length) return BlankEval.instance;
                var a = args[index];
                try
                {
                    if (a is AreaEval area) return area.GetRelativeValue(0, 0);
                    return OperandResolver.GetSingleValue(a, ec.RowIndex, ec.ColumnIndex);
                }
                catch (EvaluationException e)
                {
                    return e.GetErrorEval();
                }
            }

            internal static object ToObject(ValueEval v)
            {
                switch (v)
                {
                    case NumberEval n: return n.NumberValue;
                    case StringEval s: return s.StringValue;
                    case BoolEval b: return b.BooleanValue;
                    case ErrorEval e: return Worksheet.ErrorOf(e.ErrorCode);
                    case RefEval r: return ToObject(r.GetInnerValueEval(r.FirstSheetIndex));
                    default: return null;
                }
            }

            public SpreadsheetGear.Advanced.Cells.IValue GetValue(int index) => new CellValue(ToObject(Single(index)));

            public double GetNumber(int index)
            {
                var v = ToObject(Single(index));
                switch (v)
                {
                    case double d: return d;
                    case bool b: return b ? 1 : 0;
                    case string s: return double.TryParse(s, NumberStyles.Float | NumberStyles.AllowThousands, culture, out var d2) ? d2 : 0;
                    default: return 0;
                }
            }

            public string GetText(int index)
            {
                var v = ToObject(Single(index));
                switch (v)
                {
                    case null: return "";
                    case double d: return d.ToString("G15", culture);
                    case bool b: return b ? "TRUE" : "FALSE";
                    case ValueError e: return Worksheet.ErrorText(e);
                    default: return v.ToString();
                }
            }

            public bool GetLogical(int index)
            {
                var v = ToObject(Single(index));
                switch (v)
                {
                    case bool b: return b;
                    case double d: return d != 0;
                    case string s: return string.Equals(s, "TRUE", StringComparison.OrdinalIgnoreCase);
                    default: return false;
                }
            }

            public void GetArrayDimensions(int index, out int rows, out int columns)
            {
                rows = columns = 1;
                if (index >= 0 && index < args.Length && args[index] is AreaEval a)
                {
                    rows = a.Height;
                    columns = a.Width;
                }
            }

            public SpreadsheetGear.Advanced.Cells.IValue GetArrayValue(int index, int row, int column)
            {
                if (index >= 0 && index < args.Length && args[index] is AreaEval a)
                {
                    if (row < 0 || column < 0 || row >= a.Height || column >= a.Width) return new CellValue(null);
                    return new CellValue(ToObject(a.GetRelativeValue(row, column)));
                }
                return row == 0 && column == 0 ? GetValue(index) : new CellValue(null);
            }
        }

        private sealed class Result : CF.IValue
        {
            private object value;
            private double[,] array;

            public double Number { get => value is double d ? d : 0; set { this.value = value; array = null; } }
            public string Text { get => value as string; set { this.value = value; array = null; } }
            public bool Logical { get => value is bool b && b; set { this.value = value; array = null; } }
            public ValueError Error { get => value is ValueError e ? e : ValueError.NA; set { this.value = value; array = null; } }
            public void SetArray(double[,] values) { array = values; value = null; }

            public ValueEval ToEval(OperationEvaluationContext ec)
            {
                if (array != null)
                {
                    int rows = array.GetLength(0), cols = array.GetLength(1);
                    if (rows == 0 || cols == 0) return ErrorEval.NA;
                    if (rows == 1 && cols == 1) return new NumberEval(array[0, 0]);
                    var values = new ValueEval[rows * cols];
                    for (int r = 0; r < rows; r++)
                        for (int c = 0; c < cols; c++) values[r * cols + c] = new NumberEval(array[r, c]);
                    return new CacheAreaEval(ec.RowIndex, ec.ColumnIndex, ec.RowIndex + rows - 1, ec.ColumnIndex + cols - 1, values);
                }
                switch (value)
                {
                    case double d: return double.IsNaN(d) || double.IsInfinity(d) ? (ValueEval)ErrorEval.NUM_ERROR : new NumberEval(d);
                    case string s: return new StringEval(s);
                    case bool b: return BoolEval.ValueOf(b);
                    case ValueError e: return ErrorEval.ValueOf(Worksheet.CodeOf(e));
                    default: return BlankEval.instance;
                }
            }
        }
    }
}
