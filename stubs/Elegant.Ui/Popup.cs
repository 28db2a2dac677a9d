// Stand-ins for Elegant.Ui's popup menu, split button, drop-down and combo box (Elegant.Ui library), on Windows Forms.
using System;
using System.ComponentModel;
using System.Drawing;
using WF = System.Windows.Forms;

namespace Elegant.Ui
{
    public enum PopupPlacementMode { Bottom, Right, Left, Top }

    /// <summary>A popup of controls, shown as a Windows Forms context menu whose entries click those controls.</summary>
    public class PopupMenu : Component, ISupportInitialize
    {
        public PopupMenu() { Items = new ItemList<WF.Control>(null); }
        public PopupMenu(IContainer container) : this() { container?.Add(this); }
        public ItemList<WF.Control> Items { get; }
        public bool KeepPopupsWithOffsetPlacementWithinPlacementArea { get; set; }
        public PopupPlacementMode PlacementMode { get; set; }
        public Size Size { get; set; }
        public void BeginInit() { }
        public void EndInit() { }

        /// <summary>
        /// PlacementMode, Size and KeepPopupsWithOffsetPlacementWithinPlacementArea are stored but
        /// never read in this stub, so the menu always opens at the point Show is given; Elegant.Ui
        /// instead places its popup by its placement mode.
        /// </summary>
        public void Show(WF.Control owner, Point location)
        {
            var menu = new WF.ContextMenuStrip();
            foreach (var c in Items)
            {
                if (c is Separator) { menu.Items.Add(new WF.ToolStripSeparator()); continue; }
                if (c is Control ec && !ec.OwnVisible) continue;
                var img = (c as ButtonBase)?.DefaultSmallImage;
                var item = new WF.ToolStripMenuItem(string.IsNullOrEmpty(c.Text) ? (c as Control)?.ScreenTip.Caption ?? c.Name : c.Text, img) { Enabled = c.Enabled };
                if (c is ToggleButton tb) item.Checked = tb.Pressed;
                item.Click += (s, e) => { if (c is Control t) t.PerformClick(); };
                menu.Items.Add(item);
            }
            menu.Closed += (s, e) => owner.BeginInvoke(new Action(menu.Dispose));
            menu.Show(owner, location);
        }
    }

    /// <summary>A button with an arrow part: the main part raises ButtonClick (and Click), the arrow opens the popup.</summary>
    public class SplitButton : ButtonBase
    {
        private const int Arrow = 14;
        public PopupMenu Popup { get; set; }
        public string DescriptionText { get; set; }
        public event EventHandler ButtonClick;
        internal override Size Measure() { var s = base.Measure(); return new Size(s.Width + Arrow, s.Height); }
        internal override int ArrowWidth => Arrow;
        private bool OnArrow(EventArgs e) => e is WF.MouseEventArgs m && m.X >= Width - Arrow && Popup != null;
        protected override void OnMouseClick(WF.MouseEventArgs e)
        {
            if (e.Button == WF.MouseButtons.Left && OnArrow(e)) { Popup.Show(this, new Point(0, Height)); return; }
            base.OnMouseClick(e);
        }
        /// <summary>A click of the mouse on the arrow only opens the popup (OnMouseClick); other clicks, keys included, are the button's.</summary>
        protected override void OnClick(EventArgs e)
        {
            if (OnArrow(e)) return;
            base.OnClick(e);
            ButtonClick?.Invoke(this, e);
        }
        protected override void OnPaint(WF.PaintEventArgs e)
        {
            base.OnPaint(e);
            e.Graphics.DrawLine(SystemColors.ControlDark.ToPen(), Width - Arrow, 3, Width - Arrow, Height - 3);
            DrawArrow(e.Graphics, new Rectangle(Width - Arrow, 0, Arrow, Height), ForeColor);
        }
        internal static void DrawArrow(Graphics g, Rectangle r, Color c)
        {
            int cx = r.X + r.Width / 2, cy = r.Y + r.Height / 2;
            using (var b = new SolidBrush(c)) g.FillPolygon(b, new[] { new Point(cx - 3, cy - 1), new Point(cx + 4, cy - 1), new Point(cx, cy + 3) });
        }
    }

    /// <summary>A button that opens its popup.</summary>
    public class DropDown : ButtonBase
    {
        public PopupMenu Popup { get; set; }
        internal override Size Measure() { var s = base.Measure(); return new Size(s.Width + 12, s.Height); }
        protected override void OnClick(EventArgs e) { base.OnClick(e); Popup?.Show(this, new Point(0, Height)); }
        protected override void OnPaint(WF.PaintEventArgs e) { base.OnPaint(e); SplitButton.DrawArrow(e.Graphics, new Rectangle(Width - 12, 0, 12, Height), ForeColor); }
    }

    /// <summary>A combo box: an optional caption, then a Windows Forms combo box whose items, selection, text, events and keys it passes on.</summary>
    public class ComboBox : Control
    {
        private readonly WF.ComboBox _box = new WF.ComboBox();
        private int _editorWidth = 100;
        private bool _editable = true;

        public ComboBox()
        {
            _box.DropDownStyle = WF.ComboBoxStyle.DropDown;
            _box.SelectedIndexChanged += (s, e) => OnSelectedIndexChanged(e);
            _box.TextChanged += (s, e) => base.OnTextChanged(e);
            _box.KeyDown += (s, e) => OnKeyDown(e);
            _box.KeyUp += (s, e) => OnKeyUp(e);
            _box.KeyPress += (s, e) => OnKeyPress(e);
            _box.GotFocus += (s, e) => OnGotFocus(e);
            _box.LostFocus += (s, e) => OnLostFocus(e);
            Controls.Add(_box);
            Size = new Size(_editorWidth, _box.Height);
        }

        public WF.ComboBox.ObjectCollection Items => _box.Items;
        public int SelectedIndex { get => _box.SelectedIndex; set => _box.SelectedIndex = value; }
        public object SelectedItem { get => _box.SelectedItem; set => _box.SelectedItem = value; }
        public override string Text { get => _box.Text; set => _box.Text = value; }
        public bool Editable { get => _editable; set { _editable = value; _box.DropDownStyle = value ? WF.ComboBoxStyle.DropDown : WF.ComboBoxStyle.DropDownList; } }
        public bool FormattingEnabled { get => _box.FormattingEnabled; set => _box.FormattingEnabled = value; }
        public int TextEditorWidth { get => _editorWidth; set { _editorWidth = value; PerformLayout(); Parent?.PerformLayout(); } }
        public event EventHandler SelectedIndexChanged;
        protected virtual void OnSelectedIndexChanged(EventArgs e) => SelectedIndexChanged?.Invoke(this, e);

        /// <summary>The editor's width, or with TextEditorWidth 0 the control's own width from its resources.</summary>
        internal override Size Measure() => new Size(Math.Max(_editorWidth > 0 ? _editorWidth : Width, 60), _box.PreferredHeight + 2);
        protected override void OnLayout(WF.LayoutEventArgs e) { base.OnLayout(e); _box.Bounds = new Rectangle(0, 0, Width, _box.PreferredHeight); }
        protected override void OnGotFocus(EventArgs e) { base.OnGotFocus(e); if (!_box.Focused) _box.Focus(); }
    }
}
