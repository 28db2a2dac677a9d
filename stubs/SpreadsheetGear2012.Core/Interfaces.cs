// Stands in for SpreadsheetGear: the interfaces the suite's code binds to.
namespace SpreadsheetGear
{
    public interface ISheet
    {
        string Name { get; set; }
        int Index { get; }
    }

    public interface IWorksheet : ISheet
    {
    }
}
