// Stand-in for DevExpress.Utils.Drawing.GraphicsCache (no registry serves DevExpress): the
// GDI+ surface painters draw on.
using System.Drawing;

namespace DevExpress.Utils.Drawing
{
    public class GraphicsCache
    {
        public GraphicsCache(Graphics graphics)
        {
            Graphics = graphics;
        }

        public Graphics Graphics { get; }

        public void FillRectangle(Brush brush, Rectangle rectangle)
        {
            Graphics.FillRectangle(brush, rectangle);
        }
    }
}
