// Stands in for SpreadsheetGear.CustomFunctions: the base of the project's worksheet functions, called from formulas.
namespace SpreadsheetGear.CustomFunctions
{
    public abstract class Function
    {
        protected Function(string name, Volatility volatility, ValueType returnType)
        {
            Name = name;
            Volatility = volatility;
            ReturnType = returnType;
        }

        public string Name { get; }
        public Volatility Volatility { get; }
        public ValueType ReturnType { get; }

        /// <summary>
        /// Evaluate gets no evaluation context here, unlike SpreadsheetGear, whose Evaluate also
        /// takes an IEvaluationContext as its first argument.
        /// </summary>
        public abstract void Evaluate(IArguments arguments, IValue result);
    }

    public interface IArguments
    {
        int Count { get; }
        double GetNumber(int index);
        string GetText(int index);
        bool GetLogical(int index);
        SpreadsheetGear.Advanced.Cells.IValue GetValue(int index);
        void GetArrayDimensions(int index, out int rows, out int columns);
        SpreadsheetGear.Advanced.Cells.IValue GetArrayValue(int index, int row, int column);
    }

    public interface IValue
    {
        double Number { get; set; }
        string Text { get; set; }
        bool Logical { get; set; }
        SpreadsheetGear.ValueError Error { get; set; }
        void SetArray(double[,] values);
    }
}
