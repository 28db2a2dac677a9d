// Stand-ins for Elegant.Ui's backstage view, its pages, buttons and separators (Elegant.Ui library), on Windows Forms.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using WF = System.Windows.Forms;

namespace Elegant.Ui
{
    /// <summary>
    /// The backstage: a navigation bar on the left (a back entry, then the items: buttons, page captions, separators)
    /// and the current page on the right. It fills its form while open.
    /// </summary>
    public class BackstageView : Control, ISupportInitialize
    {
        /// <summary>
        /// The stub imitates the backstage view on Windows Forms. OnLayout walks Items from just
        /// below the 34-pixel back entry, giving each shown page caption or button a 30-pixel row
        /// and each separator 9 pixels. Only the current page, which is the set page or else the
        /// first page whose own Visible flag is on, fills the area right of the navigation bar;
        /// every other page gets zero size. OnPaint and clicks use the caption rectangles stored by
        /// the last layout, and the back entry or Escape hides the view.
        /// </summary>
        private const int RowHeight = 30, BackHeight = 34;
        private BackstageViewPage _current;
        private readonly List<KeyValuePair<Rectangle, BackstageViewPage>> _pageRects = new List<KeyValuePair<Rectangle, BackstageViewPage>>();

        public BackstageView()
        {
            SetStyle(WF.ControlStyles.ResizeRedraw | WF.ControlStyles.OptimizedDoubleBuffer | WF.ControlStyles.AllPaintingInWmPaint, true);
            Items = new ItemList<WF.Control>(this);
            Visible = false;
        }

        public ItemList<WF.Control> Items { get; }
        public int NavigationBarMaximumWidth { get; set; } = 200;
        public int NavigationBarMinimumWidth { get; set; } = 132;
        private int NavWidth => Math.Max(NavigationBarMinimumWidth, Math.Min(NavigationBarMaximumWidth, 160));

        public BackstageViewPage CurrentPage
        {
            get
            {
                if (_current != null) return _current;
                foreach (var c in Items) if (c is BackstageViewPage p && p.OwnVisible) return p;
                return null;
            }
            set { _current = value; PerformLayout(); Invalidate(); }
        }

        internal void Open(WF.Control opener)
        {
            if (Parent == null) opener.FindForm()?.Controls.Add(this);
            Visible = true;
            Focus();
        }

        /// <summary>Shown, it covers the whole of its parent, ribbon included.</summary>
        protected override void OnVisibleChanged(EventArgs e)
        {
            base.OnVisibleChanged(e);
            if (!Visible || Parent == null) return;
            Dock = WF.DockStyle.None;
            Bounds = Parent.ClientRectangle;
            Anchor = WF.AnchorStyles.Top | WF.AnchorStyles.Bottom | WF.AnchorStyles.Left | WF.AnchorStyles.Right;
            BringToFront();
            PerformLayout();
        }

        public void BeginInit() { }
        public void EndInit() { PerformLayout(); }

        protected override void OnLayout(WF.LayoutEventArgs e)
        {
            base.OnLayout(e);
            _pageRects.Clear();
            int y = BackHeight, nav = NavWidth;
            var cur = CurrentPage;
            foreach (var c in Items)
            {
                bool shown = Flow.IsShown(c);
                if (c is BackstageViewPage p)
                {
                    if (shown) { _pageRects.Add(new KeyValuePair<Rectangle, BackstageViewPage>(new Rectangle(0, y, nav, RowHeight), p)); y += RowHeight; }
                    p.Bounds = p == cur ? new Rectangle(nav + 1, 0, Math.Max(0, Width - nav - 1), Height) : new Rectangle(nav + 1, 0, 0, 0);
                }
                else if (c is BackstageViewSeparator)
                {
                    if (shown) { c.Bounds = new Rectangle(8, y, nav - 16, 9); y += 9; }
                }
                else if (shown) { c.Bounds = new Rectangle(0, y, nav, RowHeight); y += RowHeight; }
            }
            Invalidate();
        }

        protected override void OnPaint(WF.PaintEventArgs e)
        {
            var g = e.Graphics;
            int nav = NavWidth;
            using (var b = new SolidBrush(SystemColors.Highlight)) g.FillRectangle(b, 0, 0, nav, Height);
            WF.TextRenderer.DrawText(g, "\u2190", new Font(Font.FontFamily, Font.Size * 1.6f), new Rectangle(0, 0, 40, BackHeight), SystemColors.HighlightText,
                WF.TextFormatFlags.HorizontalCenter | WF.TextFormatFlags.VerticalCenter);
            var cur = CurrentPage;
            foreach (var kv in _pageRects)
            {
                if (kv.Value == cur) using (var b = new SolidBrush(SystemColors.ControlLightLight)) g.FillRectangle(b, kv.Key);
                WF.TextRenderer.DrawText(g, kv.Value.Text, Font, Rectangle.Inflate(kv.Key, -10, 0), kv.Value == cur ? SystemColors.ControlText : SystemColors.HighlightText,
                    WF.TextFormatFlags.Left | WF.TextFormatFlags.VerticalCenter | WF.TextFormatFlags.EndEllipsis);
            }
        }

        protected override void OnMouseDown(WF.MouseEventArgs e)
        {
            base.OnMouseDown(e);
            if (e.Button != WF.MouseButtons.Left) return;
            if (e.Y < BackHeight && e.X < NavWidth) { Visible = false; return; }
            foreach (var kv in _pageRects)
                if (kv.Key.Contains(e.Location) && kv.Value.Enabled) { CurrentPage = kv.Value; return; }
        }

        protected override bool ProcessCmdKey(ref WF.Message msg, WF.Keys keyData)
        {
            if (keyData == WF.Keys.Escape && Visible) { Visible = false; return true; }
            return base.ProcessCmdKey(ref msg, keyData);
        }
    }

    /// <summary>A backstage page: its panels laid out down and across.</summary>
    public class BackstageViewPage : FlowContainer
    {
        public BackstageViewPage() { Vertical = true; Gap = 8; }
        protected override void OnTextChanged(EventArgs e) { base.OnTextChanged(e); Parent?.PerformLayout(); }
        internal new Rectangle Inner => new Rectangle(12, 12, Math.Max(1, Width - 24), Math.Max(1, Height - 24));
        protected override void OnLayout(WF.LayoutEventArgs e) { Flow.Arrange(this, Inner, true, Gap, true); }
    }

    /// <summary>A button in the backstage's navigation bar.</summary>
    public class BackstageViewButton : ButtonBase
    {
        public BackstageViewButton() { FlatStyle = FlatStyle.Flat; ForeColor = SystemColors.HighlightText; BackColor = SystemColors.Highlight; TextAlign = ContentAlignment.MiddleLeft; }
    }

    public class BackstageViewSeparator : Control
    {
        public BackstageViewSeparator() { BackColor = SystemColors.Highlight; }
        protected override void OnPaint(WF.PaintEventArgs e) => e.Graphics.DrawLine(SystemColors.HighlightText.ToPen(), 0, Height / 2, Width, Height / 2);
    }
}
