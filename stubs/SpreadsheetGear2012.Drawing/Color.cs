// Stands in for SpreadsheetGear.Drawing: a color that converts between SpreadsheetGear.Color and System.Drawing.Color.
using SD = System.Drawing;

namespace SpreadsheetGear.Drawing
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
        public static Color FromArgb(int r, int g, int b) => new Color(SD.Color.FromArgb(r, g, b).ToArgb());
        public static Color FromArgb(int a, int r, int g, int b) => new Color(SD.Color.FromArgb(a, r, g, b).ToArgb());
        public static Color FromName(string name) => new Color(SD.Color.FromName(name ?? "").ToArgb());
        public static Color FromName(object name) => FromName(System.Convert.ToString(name));

        public static SD.Color GetDrawingColor(SpreadsheetGear.Color color) => SD.Color.FromArgb(color.ToArgb());
        public static Color GetSpreadsheetGearColor(SD.Color color) => new Color(color.ToArgb());

        public static bool operator ==(Color a, Color b) => a.argb == b.argb;
        public static bool operator !=(Color a, Color b) => a.argb != b.argb;
        public override bool Equals(object obj) => obj is Color c && c.argb == argb;
        public override int GetHashCode() => argb;

        public static implicit operator SD.Color(Color c) => SD.Color.FromArgb(c.argb);
        public static explicit operator Color(SD.Color c) => new Color(c.ToArgb());
        public static implicit operator SpreadsheetGear.Color(Color c) => SpreadsheetGear.Color.FromArgb(c.argb);
        public static implicit operator Color(SpreadsheetGear.Color c) => new Color(c.ToArgb());
    }
}
