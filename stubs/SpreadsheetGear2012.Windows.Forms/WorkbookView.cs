// Stands in for SpreadsheetGear.Windows.Forms.
namespace SpreadsheetGear.Windows.Forms { }
