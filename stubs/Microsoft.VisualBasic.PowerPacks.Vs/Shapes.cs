// Stand-in for Microsoft.VisualBasic.PowerPacks (Microsoft.VisualBasic.PowerPacks.Vs.dll): a
// ShapeContainer control that draws its LineShapes. Only what 008's TinyCurve uses.
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Microsoft.VisualBasic.PowerPacks
{
    public abstract class Shape : Component
    {
        public string Name { get; set; }
        public Color BorderColor { get; set; } = SystemColors.WindowText;
        public ShapeContainer Parent { get; internal set; }
        internal abstract void Draw(Graphics g);
    }

    public class LineShape : Shape
    {
        // The designer's resources set the ends of the line.
        public int X1 { get; set; }
        public int Y1 { get; set; }
        public int X2 { get; set; }
        public int Y2 { get; set; }

        internal override void Draw(Graphics g)
        {
            // Draws a one-pixel solid line in BorderColor only; the PowerPacks LineShape also has
            // BorderWidth and BorderStyle, which this stub lacks.
            using (var pen = new Pen(BorderColor)) g.DrawLine(pen, X1, Y1, X2, Y2);
        }
    }

    public class ShapeCollection : List<Shape>
    {
        private readonly ShapeContainer _owner;
        internal ShapeCollection(ShapeContainer owner) { _owner = owner; }
        public new void Add(Shape shape) { shape.Parent = _owner; base.Add(shape); _owner.Invalidate(); }
        public new void AddRange(IEnumerable<Shape> shapes) { foreach (Shape s in shapes) Add(s); }
    }

    public class ShapeContainer : UserControl
    {
        public ShapeContainer()
        {
            Shapes = new ShapeCollection(this);
            Dock = DockStyle.Fill;
            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            BackColor = Color.Transparent;
        }

        public ShapeCollection Shapes { get; }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            foreach (Shape s in Shapes)
                s.Draw(e.Graphics);
        }
    }
}
