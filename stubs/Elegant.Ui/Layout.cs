// Part of the Elegant.Ui stand-in (Elegant.Ui library): automatic layout of the containers' children, since the
// designer's positions and sizes come from resources.
using System;
using System.Drawing;
using WF = System.Windows.Forms;

namespace Elegant.Ui
{
    internal static class Flow
    {
        internal static bool IsShown(WF.Control c) => c is Control ec ? ec.OwnVisible : (c.Parent == null || !c.Parent.Visible || c.Visible);

        internal static Size PreferredOf(WF.Control c) => c is Control ec ? ec.Measure() : c.Size;

        /// <summary>True while Arrange moves a child, so that the child knows it was not placed by the designer.</summary>
        [ThreadStatic] internal static bool Arranging;

        /// <summary>Places the children one after another (down or across), wrapping at the area's edge; returns the extent used.</summary>
        internal static Size Arrange(WF.Control parent, Rectangle area, bool vertical, int gap, bool apply)
        {
            int x = area.X, y = area.Y, line = 0, maxX = area.X, maxY = area.Y;
            foreach (WF.Control c in parent.Controls)
            {
                if (!IsShown(c) || c.Dock != WF.DockStyle.None) continue;
                var s = PreferredOf(c);
                if (vertical)
                {
                    if (y > area.Y && y + s.Height > area.Bottom) { x += line + gap; y = area.Y; line = 0; }
                    if (apply) Place(c, new Rectangle(x, y, s.Width, s.Height));
                    maxX = Math.Max(maxX, x + s.Width); maxY = Math.Max(maxY, y + s.Height);
                    y += s.Height + gap; line = Math.Max(line, s.Width);
                }
                else
                {
                    if (x > area.X && x + s.Width > area.Right) { y += line + gap; x = area.X; line = 0; }
                    if (apply) Place(c, new Rectangle(x, y, s.Width, s.Height));
                    maxX = Math.Max(maxX, x + s.Width); maxY = Math.Max(maxY, y + s.Height);
                    x += s.Width + gap; line = Math.Max(line, s.Height);
                }
            }
            return new Size(maxX - area.X, maxY - area.Y);
        }

        private static void Place(WF.Control c, Rectangle bounds)
        {
            Arranging = true;
            try { c.Bounds = bounds; } finally { Arranging = false; }
        }
    }

    /// <summary>Common ground of the containers: children laid out in a flow, sized to them.</summary>
    public class FlowContainer : Control
    {
        internal bool Vertical = true;
        internal int Gap = 2;
        internal Rectangle Inner => new Rectangle(2, 2, Math.Max(1, Width - 4), Math.Max(1, Height - 4));
        /// <summary>Whether the children are laid out in a flow; otherwise they keep their bounds and the container its size.</summary>
        internal virtual bool Flows => true;
        internal override Size Measure()
        {
            if (!Flows) return Size;
            var s = Flow.Arrange(this, new Rectangle(2, 2, 10000, 10000), Vertical, Gap, false);
            return new Size(Math.Max(s.Width + 4, 8), Math.Max(s.Height + 4, 8));
        }
        protected override void OnLayout(WF.LayoutEventArgs e)
        {
            base.OnLayout(e);
            if (Flows) Flow.Arrange(this, Inner, Vertical, Gap, true);
        }
        protected override void OnVisibleChanged(EventArgs e) { base.OnVisibleChanged(e); if (Visible) PerformLayout(); }
    }
}
