// Stand-ins for Elegant.Ui's ribbon, its tab pages and groups, licenser, theme selector, form skinner and form (Elegant.Ui library), on Windows Forms.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using WF = System.Windows.Forms;

namespace Elegant.Ui
{
    /// <summary>A list of controls that, when it has an owner, also puts them in the owner's Controls.</summary>
    public class ItemList<T> : Collection<T> where T : class
    {
        private readonly WF.Control _owner;
        public ItemList(WF.Control owner) { _owner = owner; }
        public void AddRange(params T[] items) { foreach (var i in items) Add(i); }
        protected override void InsertItem(int index, T item)
        {
            base.InsertItem(index, item);
            if (_owner != null && item is WF.Control c && c.Parent != _owner) _owner.Controls.Add(c);
            _owner?.PerformLayout();
        }
        protected override void RemoveItem(int index)
        {
            if (_owner != null && this[index] is WF.Control c && c.Parent == _owner) _owner.Controls.Remove(c);
            base.RemoveItem(index);
            _owner?.PerformLayout();
        }
    }

    public static class RibbonLicenser
    {
        public static string LicenseKey { get; set; }
    }

    public class ThemeSelector : Component
    {
        public ThemeSelector() { }
        public ThemeSelector(IContainer container) { container?.Add(this); }
    }

    public class FormFrameSkinner : Component
    {
        public FormFrameSkinner() { }
        public FormFrameSkinner(IContainer container) { container?.Add(this); }
        public WF.Form Form { get; set; }
    }

    public class Form : WF.Form { }

    public class RibbonContextualTabGroup : Control
    {
        public RibbonContextualTabGroup() { TabPages = new ItemList<RibbonTabPage>(null); }
        public ItemList<RibbonTabPage> TabPages { get; }
    }

    /// <summary>The ribbon: a strip of tab captions (and the backstage's File tab), with the current tab page below it.</summary>
    public class Ribbon : Control, ISupportInitialize
    {
        private const int StripHeight = 26, FileWidth = 56;
        private RibbonTabPage _current;
        private BackstageView _backstage;
        private readonly List<KeyValuePair<Rectangle, RibbonTabPage>> _tabRects = new List<KeyValuePair<Rectangle, RibbonTabPage>>();

        public Ribbon()
        {
            SetStyle(WF.ControlStyles.ResizeRedraw | WF.ControlStyles.OptimizedDoubleBuffer | WF.ControlStyles.AllPaintingInWmPaint, true);
            TabPages = new ItemList<RibbonTabPage>(this);
            // Contextual tab groups and the quick access toolbar lists are only kept here and
            // never drawn or laid out, so none of their tabs or controls appear, unlike
            // Elegant.Ui, whose ribbon shows them.
            ContextualTabGroups = new ItemList<RibbonContextualTabGroup>(null);
            QuickAccessToolbarControls = new ItemList<WF.Control>(null);
            FrequentlyAddedToQuickAccessToolbarControls = new ItemList<WF.Control>(null);
            Dock = WF.DockStyle.Top;
            Height = StripHeight + RibbonGroup.GroupHeight + 4;
        }

        public ItemList<RibbonTabPage> TabPages { get; }
        public ItemList<RibbonContextualTabGroup> ContextualTabGroups { get; }
        public ItemList<WF.Control> QuickAccessToolbarControls { get; }
        public ItemList<WF.Control> FrequentlyAddedToQuickAccessToolbarControls { get; }

        public RibbonTabPage CurrentTabPage
        {
            get => _current ?? FirstShownPage();
            set { _current = value; PerformLayout(); Invalidate(); }
        }
        private RibbonTabPage FirstShownPage() { foreach (var p in TabPages) if (p.OwnVisible) return p; return null; }

        public BackstageView BackstageView { get => _backstage; set { _backstage = value; Invalidate(); } }
        public bool BackstageViewVisible
        {
            get => _backstage != null && _backstage.Visible;
            set { if (_backstage != null) { if (value) _backstage.Open(this); else _backstage.Visible = false; } }
        }

        public void BeginInit() { }
        public void EndInit() { PerformLayout(); }

        protected override void OnLayout(WF.LayoutEventArgs e)
        {
            base.OnLayout(e);
            var cur = CurrentTabPage;
            foreach (var p in TabPages)
                p.Bounds = p == cur ? new Rectangle(0, StripHeight, Width, Math.Max(0, Height - StripHeight)) : new Rectangle(0, StripHeight, 0, 0);
        }

        protected override void OnPaint(WF.PaintEventArgs e)
        {
            var g = e.Graphics;
            _tabRects.Clear();
            int x = 0;
            if (_backstage != null)
            {
                var fr = new Rectangle(0, 0, FileWidth, StripHeight);
                using (var b = new SolidBrush(SystemColors.Highlight)) g.FillRectangle(b, fr);
                WF.TextRenderer.DrawText(g, string.IsNullOrEmpty(_backstage.Text) ? "File" : _backstage.Text, Font, fr, SystemColors.HighlightText,
                    WF.TextFormatFlags.HorizontalCenter | WF.TextFormatFlags.VerticalCenter);
                x = FileWidth + 2;
            }
            var cur = CurrentTabPage;
            foreach (var p in TabPages)
            {
                if (!p.OwnVisible) continue;
                int w = WF.TextRenderer.MeasureText(p.Text ?? "", Font).Width + 16;
                var r = new Rectangle(x, 2, w, StripHeight - 2);
                if (p == cur) { g.FillRectangle(SystemBrushes.Window, r); g.DrawRectangle(SystemColors.ControlDark.ToPen(), r.X, r.Y, r.Width - 1, r.Height); }
                WF.TextRenderer.DrawText(g, p.Text, Font, r, p.Enabled && Enabled ? ForeColor : SystemColors.GrayText,
                    WF.TextFormatFlags.HorizontalCenter | WF.TextFormatFlags.VerticalCenter);
                _tabRects.Add(new KeyValuePair<Rectangle, RibbonTabPage>(r, p));
                x += w;
            }
            g.DrawLine(SystemColors.ControlDark.ToPen(), 0, StripHeight - 1, Width, StripHeight - 1);
        }

        protected override void OnMouseDown(WF.MouseEventArgs e)
        {
            base.OnMouseDown(e);
            if (e.Button != WF.MouseButtons.Left || !Enabled) return;
            if (_backstage != null && e.X < FileWidth && e.Y < StripHeight) { BackstageViewVisible = true; return; }
            foreach (var kv in _tabRects)
                if (kv.Key.Contains(e.Location) && kv.Value.Enabled) { CurrentTabPage = kv.Value; return; }
        }
    }

    internal static class PenOf
    {
        private static readonly Dictionary<Color, Pen> Pens = new Dictionary<Color, Pen>();
        internal static Pen ToPen(this Color c) { lock (Pens) { if (!Pens.TryGetValue(c, out var p)) Pens[c] = p = new Pen(c); return p; } }
    }

    /// <summary>A ribbon tab: its groups side by side.</summary>
    public class RibbonTabPage : FlowContainer, ISupportInitialize
    {
        public RibbonTabPage() { Vertical = false; Gap = 2; }
        public ControlImageCollection SmallImages => _small ?? (_small = new ControlImageCollection(this));
        private ControlImageCollection _small;
        protected override void OnTextChanged(EventArgs e) { base.OnTextChanged(e); Parent?.Invalidate(); }
        protected override void SetVisibleCore(bool value) { base.SetVisibleCore(value); Parent?.Invalidate(); }
        public void BeginInit() { }
        public void EndInit() { PerformLayout(); }
    }

    /// <summary>A ribbon group: its controls in columns, the caption below them, and an optional dialog launcher that runs a command.</summary>
    public class RibbonGroup : Control, ISupportInitialize
    {
        internal const int GroupHeight = 92, CaptionHeight = 18, LauncherSize = 14;
        public RibbonGroup() { SetStyle(WF.ControlStyles.ResizeRedraw, true); Height = GroupHeight; }
        public bool DialogLauncherButtonVisible { get; set; }
        public string DialogLauncherButtonCommandName { get; set; }
        private Rectangle Area(int width) => new Rectangle(3, 3, width, GroupHeight - CaptionHeight - 4);
        internal override Size Measure()
        {
            var s = Flow.Arrange(this, Area(10000), true, 1, false);
            int caption = WF.TextRenderer.MeasureText(Text ?? "", Font).Width + (DialogLauncherButtonVisible ? LauncherSize + 4 : 0);
            return new Size(Math.Max(s.Width, caption) + 8, GroupHeight);
        }
        protected override void OnLayout(WF.LayoutEventArgs e) { base.OnLayout(e); Flow.Arrange(this, Area(Math.Max(1, Width - 6)), true, 1, true); }
        protected override void OnTextChanged(EventArgs e) { base.OnTextChanged(e); Invalidate(); }
        private Rectangle Launcher => new Rectangle(Width - LauncherSize - 3, Height - LauncherSize - 2, LauncherSize, LauncherSize);
        protected override void OnPaint(WF.PaintEventArgs e)
        {
            var cap = new Rectangle(0, Height - CaptionHeight, Width - (DialogLauncherButtonVisible ? LauncherSize + 3 : 0), CaptionHeight);
            WF.TextRenderer.DrawText(e.Graphics, Text, Font, cap, SystemColors.GrayText, WF.TextFormatFlags.HorizontalCenter | WF.TextFormatFlags.VerticalCenter);
            e.Graphics.DrawLine(SystemColors.ControlDark.ToPen(), Width - 1, 3, Width - 1, Height - 3);
            if (DialogLauncherButtonVisible)
            {
                var r = Launcher;
                e.Graphics.DrawRectangle(SystemColors.ControlDark.ToPen(), r);
                e.Graphics.DrawLine(SystemColors.ControlText.ToPen(), r.X + 3, r.Y + 3, r.Right - 3, r.Bottom - 3);
            }
        }
        protected override void OnMouseDown(WF.MouseEventArgs e)
        {
            base.OnMouseDown(e);
            if (DialogLauncherButtonVisible && Launcher.Contains(e.Location) && !string.IsNullOrEmpty(DialogLauncherButtonCommandName))
                Command.ExecuteByName(DialogLauncherButtonCommandName, this);
        }
        public void BeginInit() { }
        public void EndInit() { PerformLayout(); }
    }
}
