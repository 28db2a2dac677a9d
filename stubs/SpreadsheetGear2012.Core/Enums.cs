// Stands in for SpreadsheetGear: the enumerations the suite's code uses, numbered as its integer casts need.
using System;

namespace SpreadsheetGear
{
    public enum PasteType { All = 0, AllExceptBorders = 1, ColumnWidths = 2, Comments = 3, Formats = 4, Formulas = 5, FormulasAndNumberFormats = 6, Validation = 7, Values = 8, ValuesAndNumberFormats = 9 }
    public enum PasteOperation { Add = 0, Divide = 1, Multiply = 2, None = 3, Subtract = 4 }
    public enum BordersIndex { DiagonalDown = 0, DiagonalUp = 1, EdgeBottom = 2, EdgeLeft = 3, EdgeRight = 4, EdgeTop = 5, InsideHorizontal = 6, InsideVertical = 7 }
    public enum LineStyle { Continuous = 0, Dash = 1, DashDot = 2, DashDotDot = 3, Dot = 4, Double = 5, None = 6, SlantDashDot = 7 }
    public enum BorderWeight { Hairline = 0, Medium = 1, Thick = 2, Thin = 3 }
    // Numbered as the fill patterns of the file formats (0 none, 1 solid, ...).
    public enum Pattern { None = 0, Solid = 1, Gray50 = 2, Gray75 = 3, Gray25 = 4, HorizontalStripe = 5, VerticalStripe = 6, ReverseDiagonalStripe = 7, DiagonalStripe = 8, DiagonalCrosshatch = 9, ThickDiagonalCrosshatch = 10, ThinHorizontalStripe = 11, ThinVerticalStripe = 12, ThinReverseDiagonalStripe = 13, ThinDiagonalStripe = 14, ThinHorizontalCrosshatch = 15, ThinDiagonalCrosshatch = 16, Gray16 = 17, Gray8 = 18 }
    public enum HAlign { General = 0, Left = 1, Center = 2, Right = 3, Fill = 4, Justify = 5, CenterAcrossSelection = 6, Distributed = 7 }
    public enum VAlign { Top = 0, Center = 1, Bottom = 2, Justify = 3, Distributed = 4 }
    public enum Calculation { Automatic = 0, Manual = 1, SemiAutomatic = 2 }
    public enum DeleteShiftDirection { Left = 0, Up = 1 }
    public enum InsertShiftDirection { Down = 0, Right = 1 }
    public enum FileFormat { CSV = 0, Excel8 = 1, OpenXMLWorkbook = 2, OpenXMLWorkbookMacroEnabled = 3, UnicodeText = 4 }
    public enum FindLookIn { Formulas = 0, Values = 1 }
    public enum LookAt { Part = 0, Whole = 1 }
    public enum NumberFormatType { Currency = 0, Date = 1, DateTime = 2, Fraction = 3, General = 4, None = 5, Number = 6, Percent = 7, Scientific = 8, Text = 9, Time = 10 }
    public enum PageOrientation { Landscape = 0, Portrait = 1 }
    public enum ReferenceStyle { A1 = 0, R1C1 = 1 }
    public enum SearchDirection { Next = 0, Previous = 1 }
    public enum SearchOrder { ByColumns = 0, ByRows = 1 }
    public enum SheetVisibility { Hidden = 0, VeryHidden = 1, Visible = 2 }
    public enum SortDataOption { Normal = 0, TextAsNumbers = 1 }
    public enum SortOrder { Ascending = 0, Descending = 1, None = 2 }
    public enum SortOrientation { Columns = 0, Rows = 1 }
    public enum SummaryColumn { Left = 0, Right = 1 }
    public enum SummaryRow { Above = 0, Below = 1 }
    public enum UnderlineStyle { Double = 0, DoubleAccounting = 1, None = 2, Single = 3, SingleAccounting = 4 }
    public enum ValueError { Div0 = 0, NA = 1, NotAvailable = 1, Name = 2, Null = 3, Num = 4, Ref = 5, Value = 6 }
    public enum ValueType { Empty = 0, Error = 1, Logical = 2, Number = 3, Text = 4 }
}

namespace SpreadsheetGear.Advanced.Cells
{
    public enum ValueType { Empty = 0, Error = 1, Logical = 2, Number = 3, Text = 4 }
    public enum DataType { Empty = 0, Error = 1, Logical = 2, Number = 3, Text = 4 }
}

namespace SpreadsheetGear.CustomFunctions
{
    public enum Volatility { Invariant = 0, Standard = 1, Volatile = 2 }
    public enum ValueType { All = 0, Logical = 1, Number = 2, Text = 3, Variant = 4 }
}

namespace SpreadsheetGear.Shapes
{
    public enum FormControlType { Button = 0, CheckBox = 1, ComboBox = 2, DropDown = 3, EditBox = 4, GroupBox = 5, Label = 6, ListBox = 7, OptionButton = 8, ScrollBar = 9, Spinner = 10 }
    public enum ShapeType { AutoShape = 1, Callout = 2, Chart = 3, Comment = 4, FreeForm = 5, Group = 6, FormControl = 8, Line = 9, TextBox = 14, Picture = 15, Button = 20 }
}

namespace SpreadsheetGear.Data
{
    [Flags]
    public enum SetDataFlags { None = 0, NoColumnHeaders = 1, AllText = 2, InsertCells = 4 }
}
