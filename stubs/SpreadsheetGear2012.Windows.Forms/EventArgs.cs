// Stands in for SpreadsheetGear.Windows.Forms: the event arguments of WorkbookView.
using System;

namespace SpreadsheetGear.Windows.Forms
{
    [Flags]
    public enum RangeLocationFlags { None = 0, VisibleOnly = 1 }

    public class ActiveTabChangedEventArgs : EventArgs { }

    public class CellBeginEditEventArgs : EventArgs
    {
        public bool Cancel { get; set; }
    }

    public class CellEndEditEventArgs : EventArgs
    {
        public CellEndEditEventArgs(string entry) { Entry = entry; }
        public string Entry { get; }
        public bool Cancel { get; set; }
    }

    public class RangeSelectionChangedEventArgs : EventArgs
    {
        public RangeSelectionChangedEventArgs(IRange range) { RangeSelection = range; }
        public IRange RangeSelection { get; }
    }

    public class RangeSelectionChangingEventArgs : EventArgs
    {
        public RangeSelectionChangingEventArgs(IRange range) { RangeSelection = range; }
        public IRange RangeSelection { get; }
        public bool Cancel { get; set; }
    }

    public class ScrollPositionChangedEventArgs : EventArgs { }

    public class ShowErrorEventArgs : EventArgs
    {
        public ShowErrorEventArgs(string message) { Message = message; }
        public string Message { get; }
        public bool Handled { get; set; }
    }
}
