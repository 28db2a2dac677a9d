// Stand-in for the DevExpress.Utils and DevExpress.Data types the grid uses (DevExpress libraries): appearances, formats, sort order, selection event.
using System;
using System.Drawing;

namespace DevExpress.Utils
{
    public enum FormatType { None, Numeric, DateTime, Custom }
    public enum HorzAlignment { Default, Near, Center, Far }
    public enum WordWrap { Default, Wrap, NoWrap }

    public class FormatInfo
    {
        public FormatType FormatType { get; set; }
        public string FormatString { get; set; } = "";
    }

    public class AppearanceOptions
    {
        public bool UseFont { get; set; }
        public bool UseBackColor { get; set; }
        public bool UseForeColor { get; set; }
        public bool UseTextOptions { get; set; }
    }

    public class TextOptions
    {
        public HorzAlignment HAlignment { get; set; }
        public WordWrap WordWrap { get; set; }
    }

    /// <summary>Colours, font and text options of a part of a view; Empty colours and a null font mean "not set".</summary>
    public class AppearanceObject
    {
        private Color _back = Color.Empty, _fore = Color.Empty;
        private Font _font;
        public Color BackColor { get => _back; set { _back = value; Options.UseBackColor = true; } }
        public Color ForeColor { get => _fore; set { _fore = value; Options.UseForeColor = true; } }
        public Font Font { get => _font; set { _font = value; Options.UseFont = true; } }
        public AppearanceOptions Options { get; } = new AppearanceOptions();
        public TextOptions TextOptions { get; } = new TextOptions();
    }
}

namespace DevExpress.Data
{
    public enum ColumnSortOrder { None = 0, Ascending = 1, Descending = 2 }

    public class SelectionChangedEventArgs : EventArgs { }
}
