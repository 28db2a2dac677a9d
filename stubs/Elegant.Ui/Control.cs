// Stand-in for Elegant.Ui's base control, buttons, screen tips and button images (Elegant.Ui library), built on Windows Forms.
using System;
using System.Collections.Generic;
using System.Drawing;
using WF = System.Windows.Forms;

namespace Elegant.Ui
{
    public enum ButtonState { Normal }
    public enum FlatStyle { Standard, Flat }

    /// <summary>Base of every Elegant control: a Windows Forms control whose click runs the command named by CommandName.</summary>
    public class Control : WF.Control
    {
        public string CommandName { get; set; }
        public string Id { get; set; }
        public string KeyTip { get; set; }
        public bool UseVisualThemeForForeground { get; set; }
        private ScreenTip _screenTip;
        public ScreenTip ScreenTip => _screenTip ?? (_screenTip = new ScreenTip());

        protected override void OnClick(EventArgs e)
        {
            base.OnClick(e);
            if (!string.IsNullOrEmpty(CommandName)) Command.ExecuteByName(CommandName, this);
        }

        /// <summary>The control's own Visible flag, whether or not its parent shows.</summary>
        internal bool OwnVisible { get; private set; } = true;

        /// <summary>Whether the designer (its resources) or the code gave the control a position, rather than an automatic layout.</summary>
        internal bool Placed { get; private set; }
        protected override void OnLocationChanged(EventArgs e) { if (!Flow.Arranging) Placed = true; base.OnLocationChanged(e); }
        protected override void SetVisibleCore(bool value) { OwnVisible = value; base.SetVisibleCore(value); }

        /// <summary>Clicks the control as a user would: Click handlers, then the bound command.</summary>
        internal void PerformClick() { if (Enabled) OnClick(EventArgs.Empty); }

        /// <summary>The size the control wants in an automatic layout (the designer's sizes live in resources that may be missing).</summary>
        internal virtual Size Measure() => Size;
    }

    public class ScreenTip
    {
        public string Caption { get; set; }
        public string Text { get; set; }
        public Image Image { get; set; }
    }

    public class ControlImage
    {
        public ControlImage(string stateName, Image image) { StateName = stateName; Image = image; }
        public string StateName { get; }
        public Image Image { get; }
    }

    public class ControlImageCollection
    {
        private readonly WF.Control _owner;
        public ControlImageCollection(WF.Control owner) { _owner = owner; }
        public List<ControlImage> Images { get; } = new List<ControlImage>();
        public void SetImage(ButtonState state, Image image)
        {
            Images.RemoveAll(i => i.StateName == state.ToString());
            Images.Add(new ControlImage(state.ToString(), image));
            _owner?.Invalidate();
        }
        internal Image Normal => Images.Find(i => i.Image != null)?.Image;
    }

    /// <summary>A clickable control that draws its image and text as a push button; Enter and Space click it.</summary>
    public class ButtonBase : Control
    {
        public ButtonBase()
        {
            // The button raises its own clicks on mouse up, so that quick clicks are clicks, as on a Windows Forms button.
            SetStyle(WF.ControlStyles.StandardClick | WF.ControlStyles.StandardDoubleClick, false);
            SetStyle(WF.ControlStyles.Selectable | WF.ControlStyles.UserPaint |
                     WF.ControlStyles.AllPaintingInWmPaint | WF.ControlStyles.OptimizedDoubleBuffer | WF.ControlStyles.ResizeRedraw, true);
            LargeImages = new ControlImageCollection(this);
            SmallImages = new ControlImageCollection(this);
            Size = new Size(80, 22);
        }
        public ControlImageCollection LargeImages { get; }
        public ControlImageCollection SmallImages { get; }
        private Image _defaultSmallImage;
        public Image DefaultSmallImage { get => _defaultSmallImage ?? SmallImages.Normal; set { _defaultSmallImage = value; Invalidate(); } }
        public FlatStyle FlatStyle { get; set; }
        public ContentAlignment ImageAlign { get; set; } = ContentAlignment.MiddleLeft;
        public ContentAlignment TextAlign { get; set; } = ContentAlignment.MiddleCenter;
        public int ImageToTextSpace { get; set; } = 3;
        public WF.TextImageRelation TextImageRelation { get; set; } = WF.TextImageRelation.ImageBeforeText;
        protected bool Hot, Down;

        protected virtual bool ShowPressed => Down;
        /// <summary>The width at the right kept for an arrow part, which the caption leaves free.</summary>
        internal virtual int ArrowWidth => 0;

        internal override Size Measure()
        {
            var t = WF.TextRenderer.MeasureText(Text ?? "", Font);
            var img = DefaultSmallImage ?? LargeImages.Normal;
            int w = 8 + (string.IsNullOrEmpty(Text) ? 0 : t.Width) + (img == null ? 0 : 16 + ImageToTextSpace);
            return new Size(Math.Max(w, 24), Math.Max(22, t.Height + 6));
        }

        protected override void OnTextChanged(EventArgs e) { base.OnTextChanged(e); Invalidate(); }
        private static readonly WF.ToolTip Tip = new WF.ToolTip();
        protected override void OnMouseEnter(EventArgs e)
        {
            Hot = true; Invalidate();
            var tip = string.IsNullOrEmpty(ScreenTip.Text) ? ScreenTip.Caption : ScreenTip.Text;
            if (!string.IsNullOrEmpty(tip)) Tip.SetToolTip(this, tip);
            base.OnMouseEnter(e);
        }
        protected override void OnMouseLeave(EventArgs e) { Hot = false; Invalidate(); base.OnMouseLeave(e); }
        protected override void OnGotFocus(EventArgs e) { Invalidate(); base.OnGotFocus(e); }
        protected override void OnLostFocus(EventArgs e) { Invalidate(); base.OnLostFocus(e); }
        protected override void OnMouseDown(WF.MouseEventArgs e) { if (e.Button == WF.MouseButtons.Left) { Down = true; Invalidate(); } base.OnMouseDown(e); }
        protected override void OnMouseUp(WF.MouseEventArgs e)
        {
            bool wasDown = Down;
            Down = false; Invalidate();
            base.OnMouseUp(e);
            if (wasDown && e.Button == WF.MouseButtons.Left && ClientRectangle.Contains(e.Location)) { OnClick(e); OnMouseClick(e); }
        }
        protected override void OnKeyUp(WF.KeyEventArgs e)
        {
            base.OnKeyUp(e);
            if (e.KeyCode == WF.Keys.Enter || e.KeyCode == WF.Keys.Space) OnClick(EventArgs.Empty);
        }

        protected override void OnPaint(WF.PaintEventArgs e)
        {
            var r = ClientRectangle;
            if (ShowPressed) WF.ControlPaint.DrawBorder3D(e.Graphics, r, WF.Border3DStyle.SunkenOuter);
            else if (Hot || FlatStyle == FlatStyle.Standard) WF.ControlPaint.DrawBorder3D(e.Graphics, r, WF.Border3DStyle.RaisedInner);
            var x = 6;
            var img = DefaultSmallImage ?? LargeImages.Normal;
            if (img != null)
            {
                int h = Math.Min(img.Height, Math.Max(1, Height - 4));
                int w = img.Height == 0 ? h : img.Width * h / img.Height;
                e.Graphics.DrawImage(img, x, (Height - h) / 2, w, h);
                x += w + ImageToTextSpace;
            }
            var flags = img == null ? Label.Flags(TextAlign) & ~WF.TextFormatFlags.WordBreak
                                    : WF.TextFormatFlags.VerticalCenter | WF.TextFormatFlags.EndEllipsis | WF.TextFormatFlags.Left;
            WF.TextRenderer.DrawText(e.Graphics, Text, Font, new Rectangle(x, 0, Math.Max(0, Width - x - 2 - ArrowWidth), Height),
                                     Enabled ? ForeColor : SystemColors.GrayText, flags);
            if (Focused) WF.ControlPaint.DrawFocusRectangle(e.Graphics, Rectangle.Inflate(r, -2, -2));
        }
    }

    public class Button : ButtonBase { }

    /// <summary>A button that keeps a pressed state; a click toggles Pressed, then raises Click.</summary>
    public class ToggleButton : ButtonBase
    {
        private bool _pressed;
        public bool Pressed
        {
            get => _pressed;
            set { if (_pressed == value) return; _pressed = value; Invalidate(); OnPressedChanged(EventArgs.Empty); }
        }
        public event EventHandler PressedChanged;
        protected virtual void OnPressedChanged(EventArgs e) => PressedChanged?.Invoke(this, e);
        protected override bool ShowPressed => Down || _pressed;
        protected override void OnClick(EventArgs e) { Pressed = !Pressed; base.OnClick(e); }
    }
}
