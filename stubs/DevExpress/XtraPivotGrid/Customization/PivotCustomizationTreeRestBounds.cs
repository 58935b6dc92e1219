// Stand-in for DevExpress.XtraPivotGrid.Customization.PivotCustomizationTreeRestBounds (no registry serves DevExpress): the part of a tree row right
// of its indentation.
using System.Drawing;

namespace DevExpress.XtraPivotGrid.Customization
{
    public class PivotCustomizationTreeRestBounds
    {
        public const int IndentWidth = 16;

        public PivotCustomizationTreeRestBounds(Rectangle bounds)
        {
            Bounds = bounds;
        }

        public Rectangle Bounds { get; private set; }

        public void Indent(int levels)
        {
            var shift = System.Math.Min(Bounds.Width, levels * IndentWidth);
            Bounds = new Rectangle(Bounds.X + shift, Bounds.Y, Bounds.Width - shift, Bounds.Height);
        }
    }
}
