// Stands in for SpreadsheetGear: the interfaces the suite's code binds to (members as its callers use them).
using System;
using System.Collections;
using System.Globalization;

namespace SpreadsheetGear
{
    public interface IWorkbookSet
    {
        IWorkbooks Workbooks { get; }
        CultureInfo Culture { get; }
        void Add(CustomFunctions.Function function);
        bool BackgroundCalculation { get; set; }
        bool CalculateBeforeSave { get; set; }
        Calculation Calculation { get; set; }
        bool Iteration { get; set; }
        int MaxIterations { get; set; }
        double MaxChange { get; set; }
        ReferenceStyle ReferenceStyle { get; set; }
        int MaxRows { get; }
        int MaxColumns { get; }
        bool HasLock { get; }
        void BeginUpdate();
        void EndUpdate();
        void Calculate();
        void CalculateFullRebuild();
        void Dispose();
    }

    public interface IWorkbooks : IEnumerable
    {
        IWorkbook this[int index] { get; }
        IWorkbook this[string name] { get; }
        int Count { get; }
        IWorkbook Add();
        IWorkbook Open(string filename);
        IWorkbook Open(string filename, string password);
        IWorkbook OpenFromMemory(byte[] data);
        IWorkbook OpenFromStream(System.IO.Stream stream);
    }

    public interface IWorkbook
    {
        IWorkbookSet WorkbookSet { get; }
        IWorksheets Worksheets { get; }
        ISheets Sheets { get; }
        INames Names { get; }
        IWorksheet ActiveWorksheet { get; }
        string FullName { get; set; }
        string Name { get; }
        bool IsModified { get; set; }
        IWorkbookWindowInfo WindowInfo { get; }
        void Protect(string password, bool structure, bool windows);
        void Unprotect(string password);
        void Save();
        void SaveAs(string filename, FileFormat fileFormat);
        void SaveAs(string filename, FileFormat fileFormat, string password);
        byte[] SaveToMemory(FileFormat fileFormat);
        void Close();
    }

    public interface ISheet
    {
        string Name { get; set; }
        int Index { get; }
        SheetVisibility Visible { get; set; }
        IWorkbook Workbook { get; }
        IWorkbookSet WorkbookSet { get; }
        void Delete();
        void Select();
    }

    public interface ISheets : IEnumerable
    {
        ISheet this[int index] { get; }
        ISheet this[string name] { get; }
        int Count { get; }
    }

    public interface IWorksheet : ISheet
    {
        IRange Cells { get; }
        IRange Range { get; }
        IRange UsedRange { get; }
        INames Names { get; }
        IOutline Outline { get; }
        IPageSetup PageSetup { get; }
        Shapes.IShapes Shapes { get; }
        IWorksheetWindowInfo WindowInfo { get; }
        bool ProtectContents { get; set; }
        void Protect(string password);
        void Unprotect(string password);
        IWorksheet CopyAfter(ISheet after);
        object EvaluateValue(string formula);
    }

    public interface IWorksheets : IEnumerable
    {
        IWorksheet this[int index] { get; }
        IWorksheet this[string name] { get; }
        int Count { get; }
        IWorksheet Add();
        IWorksheet AddAfter(ISheet after);
        IWorksheet AddBefore(ISheet before);
        void Protect(string password);
        void Unprotect(string password);
    }

    public interface IRange : IEnumerable
    {
        IRange this[int row, int column] { get; }
        IRange this[string address] { get; }
        IRange this[int row1, int column1, int row2, int column2] { get; }
        IWorksheet Worksheet { get; }
        int Row { get; }
        int Column { get; }
        int RowCount { get; }
        int ColumnCount { get; }
        int CellCount { get; }
        IRange Cells { get; }
        IRange Range { get; }
        IRange Rows { get; }
        IRange Columns { get; }
        IRange EntireRow { get; }
        IRange EntireColumn { get; }
        IRange MergeArea { get; }
        IRange EntireMergeArea { get; }
        bool MergeCells { get; set; }
        string Address { get; }
        string GetAddress(bool rowAbsolute, bool columnAbsolute, ReferenceStyle referenceStyle, bool external, IRange relativeTo);
        object Value { get; set; }
        string Text { get; }
        string Formula { get; set; }
        string FormulaR1C1 { get; set; }
        string FormulaArray { get; set; }
        bool HasFormula { get; }
        ValueType ValueType { get; }
        string NumberFormat { get; set; }
        NumberFormatType NumberFormatType { get; }
        IFont Font { get; }
        IInterior Interior { get; }
        IBorders Borders { get; }
        HAlign HorizontalAlignment { get; set; }
        bool HorizontalAlignmentDefined { get; }
        VAlign VerticalAlignment { get; set; }
        bool VerticalAlignmentDefined { get; }
        bool WrapText { get; set; }
        bool WrapTextDefined { get; }
        bool ShrinkToFit { get; set; }
        int Orientation { get; set; }
        bool OrientationDefined { get; }
        bool Locked { get; set; }
        bool LockedDefined { get; }
        bool Hidden { get; set; }
        int OutlineLevel { get; set; }
        double ColumnWidth { get; set; }
        double RowHeight { get; set; }
        double Width { get; }
        double Height { get; }
        IComment Comment { get; }
        IComment AddComment(string text);
        void ClearComments();
        IValidation Validation { get; }
        void Activate();
        void Select();
        void AutoFit();
        void Clear();
        void ClearContents();
        void Copy(IRange destination);
        void Copy(IRange destination, PasteType pasteType = PasteType.All, PasteOperation pasteOperation = PasteOperation.None, bool skipBlanks = false, bool transpose = false);
        void CopyFromDataTable(System.Data.DataTable dataTable, Data.SetDataFlags flags);
        void Insert();
        void Insert(InsertShiftDirection shift);
        void Delete();
        void Delete(DeleteShiftDirection shift);
        void FillDown();
        IRange Find(object what, IRange after, FindLookIn lookIn, LookAt lookAt, SearchOrder searchOrder, SearchDirection searchDirection, bool matchCase);
        bool Replace(string what, string replacement, LookAt lookAt, SearchOrder searchOrder, bool matchCase);
        IRange Intersect(IRange other);
        void Merge();
        void UnMerge();
        void Sort(SortOrientation orientation, bool matchCase, params SortKey[] keys);
    }

    public interface IName
    {
        string Name { get; set; }
        string RefersTo { get; set; }
        IRange RefersToRange { get; }
        void Delete();
    }

    public interface INames : IEnumerable
    {
        IName this[string name] { get; }
        IName this[int index] { get; }
        int Count { get; }
        IName Add(string name, string refersTo);
        bool Contains(IName name);
    }

    public interface IFont
    {
        bool Bold { get; set; }
        bool BoldDefined { get; }
        bool Italic { get; set; }
        bool ItalicDefined { get; }
        string Name { get; set; }
        bool NameDefined { get; }
        double Size { get; set; }
        bool SizeDefined { get; }
        Color Color { get; set; }
        bool ColorDefined { get; }
        bool Strikethrough { get; set; }
        bool StrikethroughDefined { get; }
        bool Subscript { get; set; }
        bool Superscript { get; set; }
        UnderlineStyle Underline { get; set; }
        bool UnderlineDefined { get; }
    }

    public interface IInterior
    {
        Color Color { get; set; }
        bool ColorDefined { get; }
        int ColorIndex { get; set; }
        Pattern Pattern { get; set; }
        Color PatternColor { get; set; }
    }

    public interface IBorder
    {
        Color Color { get; set; }
        bool ColorDefined { get; }
        LineStyle LineStyle { get; set; }
        bool LineStyleDefined { get; }
        BorderWeight Weight { get; set; }
        bool WeightDefined { get; }
    }

    public interface IBorders
    {
        IBorder this[BordersIndex index] { get; }
        Color Color { get; set; }
        int ColorIndex { get; set; }
        LineStyle LineStyle { get; set; }
        BorderWeight Weight { get; set; }
    }

    public interface IComment
    {
        Shapes.IShape Shape { get; }
        void Delete();
    }

    public interface IValidation
    {
        void Delete();
    }

    public interface IOutline
    {
        SummaryRow SummaryRow { get; set; }
        SummaryColumn SummaryColumn { get; set; }
    }

    public interface IPageSetup
    {
        string CenterFooter { get; set; }
        string CenterHeader { get; set; }
        string LeftFooter { get; set; }
        string LeftHeader { get; set; }
        string RightFooter { get; set; }
        string RightHeader { get; set; }
        bool FitToPages { get; set; }
        object FitToPagesTall { get; set; }
        object FitToPagesWide { get; set; }
        PageOrientation Orientation { get; set; }
        string PrintArea { get; set; }
        string PrintTitleRows { get; set; }
        object Zoom { get; set; }
    }

    public interface IPane
    {
        int Index { get; }
        int ScrollRow { get; set; }
        int ScrollColumn { get; set; }
    }

    public interface IPanes : IEnumerable
    {
        IPane this[int index] { get; }
        int Count { get; }
    }

    public interface IWorkbookWindowInfo
    {
        bool DisplayHorizontalScrollBar { get; set; }
        bool DisplayVerticalScrollBar { get; set; }
        bool DisplayWorkbookTabs { get; set; }
    }

    public interface IWorksheetWindowInfo
    {
        IPane ActivePane { get; }
        IPanes Panes { get; }
        bool DisplayGridlines { get; set; }
        bool DisplayHeadings { get; set; }
        bool DisplayOutline { get; set; }
        bool DisplayZeros { get; set; }
        bool FreezePanes { get; set; }
        int ScrollRow { get; set; }
        int ScrollColumn { get; set; }
        int SplitRows { get; set; }
        int SplitColumns { get; set; }
        int Zoom { get; set; }
    }

    public class SortKey
    {
        public SortKey(int key, SortOrder order, SortDataOption dataOption)
        {
            Key = key;
            Order = order;
            DataOption = dataOption;
        }

        public int Key { get; }
        public SortOrder Order { get; }
        public SortDataOption DataOption { get; }
    }
}

namespace SpreadsheetGear.Advanced.Cells
{
    public interface IValue
    {
        ValueType Type { get; }
        double Number { get; }
        string Text { get; }
        bool Logical { get; }
        SpreadsheetGear.ValueError Error { get; }
        bool IsEmpty { get; }
        bool IsNumber { get; }
        bool HasFormula { get; }
        string Formula { get; }
    }

    public interface IValues
    {
        IValue this[int row, int column] { get; }
        void SetNumber(int row, int column, double number);
        void SetText(int row, int column, string text);
        void SetLogical(int row, int column, bool logical);
        void SetError(int row, int column, SpreadsheetGear.ValueError error);
        void SetFormula(int row, int column, string formula);
        void Clear(int row, int column);
    }
}

namespace SpreadsheetGear.Shapes
{
    public interface IShape
    {
        string Name { get; set; }
        ShapeType Type { get; }
        FormControlType FormControlType { get; }
        IControlFormat ControlFormat { get; }
        ITextFrame TextFrame { get; }
        ILineFormat Line { get; }
        SpreadsheetGear.ISheet Sheet { get; }
        SpreadsheetGear.IRange TopLeftCell { get; }
        double Left { get; set; }
        double Top { get; set; }
        double Width { get; set; }
        double Height { get; set; }
        bool Visible { get; set; }
        bool Locked { get; set; }
        bool LockAspectRatio { get; set; }
        void Delete();
    }

    public interface IShapes : IEnumerable
    {
        IShape this[int index] { get; }
        IShape this[string name] { get; }
        int Count { get; }
        IShape AddFormControl(FormControlType type, double left, double top, double width, double height);
    }

    public interface IControlFormat
    {
        string LinkedCell { get; set; }
        double Value { get; set; }
    }

    public interface ILineFormat
    {
        bool Visible { get; set; }
    }

    public interface ITextFrame
    {
        ICharacters Characters { get; }
    }

    public interface ICharacters
    {
        string Text { get; set; }
    }
}
