// Stand-ins for Elegant.Ui's panels, labels, pictures, separators, button groups and status bar (Elegant.Ui library), on Windows Forms.
using System;
using System.Drawing;
using WF = System.Windows.Forms;

namespace Elegant.Ui
{
    public enum PanelBorderStyle { None, Single }
    public enum SeparatorOrientation { Horizontal, Vertical }

    /// <summary>A container whose children keep the positions and sizes that the designer gives them; when it places none (its resources missing), they flow down.</summary>
    public class Panel : FlowContainer
    {
        internal override bool Flows { get { foreach (WF.Control c in Controls) if (c is Control ec && ec.Placed) return false; return true; } }
        private PanelBorderStyle _borderStyle;
        public PanelBorderStyle BorderStyle { get => _borderStyle; set { _borderStyle = value; Invalidate(); } }
        protected override void OnPaint(WF.PaintEventArgs e)
        {
            base.OnPaint(e);
            if (_borderStyle == PanelBorderStyle.Single) WF.ControlPaint.DrawBorder(e.Graphics, ClientRectangle, SystemColors.ControlDark, WF.ButtonBorderStyle.Solid);
        }
        /// <summary>At least the MinimumSize of its resources: a panel whose child the code hides keeps its room in the layout.</summary>
        internal override Size Measure() { var s = base.Measure(); return new Size(Math.Max(s.Width, MinimumSize.Width), Math.Max(s.Height, MinimumSize.Height)); }
    }

    /// <summary>Buttons side by side.</summary>
    public class ButtonGroup : FlowContainer
    {
        public ButtonGroup() { Vertical = false; Gap = 0; }
    }

    public class Label : Control
    {
        public Label() { SetStyle(WF.ControlStyles.ResizeRedraw | WF.ControlStyles.SupportsTransparentBackColor, true); }
        private ContentAlignment _align = ContentAlignment.MiddleLeft;
        public ContentAlignment TextAlignment { get => _align; set { _align = value; Invalidate(); } }
        protected override void OnTextChanged(EventArgs e) { base.OnTextChanged(e); Parent?.PerformLayout(); Invalidate(); }
        internal override Size Measure()
        {
            var t = WF.TextRenderer.MeasureText(Text ?? "", Font);
            if (t.Width > 400) t = WF.TextRenderer.MeasureText(Text, Font, new Size(400, 0), WF.TextFormatFlags.WordBreak);
            return new Size(t.Width + 6, Math.Max(22, t.Height + 4));
        }
        internal static WF.TextFormatFlags Flags(ContentAlignment a)
        {
            var f = WF.TextFormatFlags.EndEllipsis | WF.TextFormatFlags.WordBreak;
            var s = a.ToString();
            f |= s.StartsWith("Top") ? WF.TextFormatFlags.Top : s.StartsWith("Bottom") ? WF.TextFormatFlags.Bottom : WF.TextFormatFlags.VerticalCenter;
            f |= s.EndsWith("Left") ? WF.TextFormatFlags.Left : s.EndsWith("Right") ? WF.TextFormatFlags.Right : WF.TextFormatFlags.HorizontalCenter;
            return f;
        }
        protected override void OnPaint(WF.PaintEventArgs e)
        {
            WF.TextRenderer.DrawText(e.Graphics, Text, Font, ClientRectangle, Enabled ? ForeColor : SystemColors.GrayText, Flags(_align));
        }
    }

    public class PictureBox : Control
    {
        public PictureBox() { BackgroundImageLayout = WF.ImageLayout.Zoom; }
    }

    /// <summary>A line between controls; a separator with a caption draws the caption before the line.</summary>
    public class Separator : Control
    {
        private SeparatorOrientation _orientation;
        public SeparatorOrientation Orientation { get => _orientation; set { _orientation = value; Invalidate(); } }
        internal override Size Measure()
        {
            if (_orientation == SeparatorOrientation.Vertical) return new Size(6, 22);
            var t = WF.TextRenderer.MeasureText(Text ?? "", Font);
            return new Size(Math.Max(t.Width + 8, 60), string.IsNullOrEmpty(Text) ? 6 : t.Height + 6);
        }
        protected override void OnPaint(WF.PaintEventArgs e)
        {
            using (var pen = new Pen(SystemColors.ControlDark))
            {
                if (_orientation == SeparatorOrientation.Vertical) { e.Graphics.DrawLine(pen, Width / 2, 2, Width / 2, Height - 2); return; }
                int x = 0;
                if (!string.IsNullOrEmpty(Text))
                {
                    var t = WF.TextRenderer.MeasureText(Text, Font);
                    WF.TextRenderer.DrawText(e.Graphics, Text, Font, new Point(0, (Height - t.Height) / 2), ForeColor);
                    x = t.Width + 4;
                }
                if (x < Width) e.Graphics.DrawLine(pen, x, Height / 2, Width, Height / 2);
            }
        }
    }

    /// <summary>Status bar along the form's bottom: the controls area on the left, the notifications area on the right.</summary>
    public class StatusBar : Control
    {
        private StatusBarControlsArea _controlsArea;
        private StatusBarNotificationsArea _notificationsArea;
        public StatusBar() { Dock = WF.DockStyle.Bottom; Height = 26; }
        public bool IntegrateWithForm { get; set; }
        public StatusBarControlsArea ControlsArea { get => _controlsArea; set { _controlsArea = value; Adopt(value); } }
        public StatusBarNotificationsArea NotificationsArea { get => _notificationsArea; set { _notificationsArea = value; Adopt(value); } }
        private void Adopt(WF.Control c) { if (c != null && c.Parent != this) Controls.Add(c); PerformLayout(); }
        protected override void OnLayout(WF.LayoutEventArgs e)
        {
            base.OnLayout(e);
            int left = 0, right = Width;
            foreach (WF.Control c in Controls)
            {
                if (c.Dock != WF.DockStyle.None) continue;
                int w = Math.Min(Flow.PreferredOf(c).Width, Math.Max(0, right - left));
                if (c is StatusBarNotificationsArea) { right -= w; c.Bounds = new Rectangle(right, 0, w, Height); }
                else { c.Bounds = new Rectangle(left, 0, w, Height); left += w; }
            }
        }
        protected override void OnPaint(WF.PaintEventArgs e)
        {
            using (var pen = new Pen(SystemColors.ControlDark)) e.Graphics.DrawLine(pen, 0, 0, Width, 0);
        }
    }

    public class StatusBarAreaBase : FlowContainer
    {
        public StatusBarAreaBase() { Vertical = false; }
    }
    public class StatusBarControlsArea : StatusBarAreaBase { }
    public class StatusBarNotificationsArea : StatusBarAreaBase { }

    public class StatusBarPane : FlowContainer
    {
        public StatusBarPane() { Vertical = false; }
        /// <summary>A button shown or hidden changes the pane's width: its area places the panes again, then the pane its buttons in its new width (its own layout, still running, takes no nested one).</summary>
        protected override void OnLayout(WF.LayoutEventArgs e) { base.OnLayout(e); if (Parent != null && Measure() != Size) { Parent.PerformLayout(); base.OnLayout(e); } }
    }
}
