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

        /// <summary>A pen of the colour, kept for the life of the cache's graphics.</summary>
        public Pen GetPen(Color color)
        {
            return new Pen(color);
        }

        public void FillRectangle(Color color, Rectangle rectangle)
        {
            using (var brush = new SolidBrush(color))
            {
                Graphics.FillRectangle(brush, rectangle);
            }
        }

        public void DrawRectangle(Pen pen, Rectangle rectangle)
        {
            Graphics.DrawRectangle(pen, rectangle);
        }

        public void DrawLine(Pen pen, Point from, Point to)
        {
            Graphics.DrawLine(pen, from, to);
        }

        /// <summary>The size the text takes in the font (an appearance without one: the default font), wrapped at maxWidth.</summary>
        public SizeF CalcTextSize(string text, Font font, StringFormat format, int maxWidth)
        {
            return Graphics.MeasureString(text, font ?? AppearanceObject.DefaultFont, maxWidth, format);
        }

        public void DrawImage(Image image, Point location)
        {
            Graphics.DrawImage(image, location);
        }

        public void DrawImage(Image image, Rectangle bounds)
        {
            Graphics.DrawImage(image, bounds);
        }
    }
}
