// Stand-in for the ribbon's drawing code (DevExpress.XtraBars.Ribbon.Drawing; no registry serves
// DevExpress): paints a ribbon group's caption along its bottom and a separator at its right.
using System.Drawing;
using System.Windows.Forms;

namespace DevExpress.XtraBars.Ribbon.Drawing
{
    public static class RibbonPageGroupPainter
    {
        public const int CaptionHeight = 18;

        public static void Draw(Graphics graphics, Rectangle bounds, string caption, Font font)
        {
            var captionBounds = new Rectangle(bounds.Left, bounds.Bottom - CaptionHeight, bounds.Width - 1, CaptionHeight);
            TextRenderer.DrawText(graphics, caption ?? string.Empty, font, captionBounds, SystemColors.GrayText,
                TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
            using (var pen = new Pen(SystemColors.ControlDark))
            {
                graphics.DrawLine(pen, bounds.Right - 1, bounds.Top + 2, bounds.Right - 1, bounds.Bottom - 2);
            }
        }
    }
}
