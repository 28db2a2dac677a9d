// Stands in for SpreadsheetGear.Drawing.
namespace SpreadsheetGear.Drawing { }
