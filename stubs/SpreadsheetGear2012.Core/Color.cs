// Stands in for SpreadsheetGear: colors (ARGB values), the named colors the callers use and Factory.
using System.Globalization;
using SD = System.Drawing;

namespace SpreadsheetGear
{
    public struct Color
    {
        private readonly int argb;

        private Color(int argb)
        {
            this.argb = argb;
        }

        public byte A => (byte)(argb >> 24);
        public byte R => (byte)(argb >> 16);
        public byte G => (byte)(argb >> 8);
        public byte B => (byte)argb;

        public int ToArgb() => argb;

        public static Color FromArgb(int argb) => new Color(argb);
        public static Color FromArgb(int r, int g, int b) => FromArgb(255, r, g, b);
        public static Color FromArgb(int a, int r, int g, int b) => new Color((a & 255) << 24 | (r & 255) << 16 | (g & 255) << 8 | (b & 255));
        public static Color FromName(string name) => (Color)SD.Color.FromName(name);

        public static Color Blue => (Color)SD.Color.Blue;
        public static Color DarkGray => (Color)SD.Color.DarkGray;
        public static Color Red => (Color)SD.Color.Red;
        public static Color GreenYellow => (Color)SD.Color.GreenYellow;

        public static bool operator ==(Color a, Color b) => a.argb == b.argb;
        public static bool operator !=(Color a, Color b) => a.argb != b.argb;
        public override bool Equals(object obj) => obj is Color c && c.argb == argb;
        public override int GetHashCode() => argb;
        public override string ToString() => "#" + argb.ToString("X8", CultureInfo.InvariantCulture);

        public static implicit operator SD.Color(Color c) => SD.Color.FromArgb(c.argb);
        public static explicit operator Color(SD.Color c) => new Color(c.ToArgb());
    }

    public static class Colors
    {
        public static Color Black => Color.FromArgb(255, 0, 0, 0);
        public static Color White => Color.FromArgb(255, 255, 255, 255);
        public static Color Transparent => Color.FromArgb(0, 255, 255, 255);
        public static Color Blue => (Color)SD.Color.Blue;
        public static Color DarkBlue => (Color)SD.Color.DarkBlue;
        public static Color DarkGreen => (Color)SD.Color.DarkGreen;
        public static Color LightBlue => (Color)SD.Color.LightBlue;
        public static Color LightGray => (Color)SD.Color.LightGray;
        public static Color LightSteelBlue => (Color)SD.Color.LightSteelBlue;
        public static Color Linen => (Color)SD.Color.Linen;
        public static Color OrangeRed => (Color)SD.Color.OrangeRed;
        public static Color Pink => (Color)SD.Color.Pink;
        public static Color Red => (Color)SD.Color.Red;
    }

    public static class Factory
    {
        /// <summary>
        /// The workbook set made here is an NpoiBacked.WorkbookSet built on NPOI workbooks, unlike
        /// SpreadsheetGear, which does not use NPOI; the other overloads here all go through these
        /// two, and a null culture falls back to the current culture.
        /// </summary>
        public static IWorkbookSet GetWorkbookSet() => new NpoiBacked.WorkbookSet(CultureInfo.CurrentCulture);
        public static IWorkbookSet GetWorkbookSet(CultureInfo culture) => new NpoiBacked.WorkbookSet(culture ?? CultureInfo.CurrentCulture);
        public static IWorkbook GetWorkbook() => GetWorkbookSet().Workbooks.Add();
        public static IWorkbook GetWorkbook(CultureInfo culture) => GetWorkbookSet(culture).Workbooks.Add();
        public static IWorkbook GetWorkbook(string filename) => GetWorkbookSet().Workbooks.Open(filename);
        public static IWorkbook GetWorkbook(string filename, CultureInfo culture) => GetWorkbookSet(culture).Workbooks.Open(filename);
    }
}
