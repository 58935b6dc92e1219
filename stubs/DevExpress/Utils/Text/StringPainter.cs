// Stand-in for DevExpress.Utils.Text.StringPainter (no registry serves DevExpress): measures a
// text as an appearance paints it, wrapped to a maximum width.
using System.Drawing;
using System.Windows.Forms;

namespace DevExpress.Utils.Text
{
    /// <summary>
    /// Measures with TextRenderer in the appearance font or control default, wrapping at maxWidth
    /// unless WordWrap is NoWrap.
    /// </summary>
    public class StringPainter
    {
        public static StringPainter Default { get; } = new StringPainter();

        public StringInfo Calculate(Graphics graphics, AppearanceObject appearance, string text, int maxWidth)
        {
            var font = appearance?.Font ?? Control.DefaultFont;
            var flags = TextFormatFlags.WordBreak;
            if (appearance?.TextOptions.WordWrap == WordWrap.NoWrap)
            {
                flags = TextFormatFlags.SingleLine;
            }

            var size = TextRenderer.MeasureText(graphics, text ?? string.Empty, font, new Size(maxWidth, int.MaxValue), flags);
            return new StringInfo(new Rectangle(Point.Empty, size));
        }
    }

    public class StringInfo
    {
        public StringInfo(Rectangle bounds)
        {
            Bounds = bounds;
        }

        public Rectangle Bounds { get; }
    }
}
