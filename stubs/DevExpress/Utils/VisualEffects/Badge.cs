// Stand-in for DevExpress.Utils.VisualEffects.Badge (no registry serves DevExpress): a small
// filled rounded label with a text (a count) drawn over its target at Properties.Offset.
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace DevExpress.Utils.VisualEffects
{
    public class Badge : AdornerElement
    {
        public BadgeProperties Properties { get; } = new BadgeProperties();

        public AppearanceObject Appearance { get; } = new AppearanceObject();

        internal override void Paint(Graphics graphics)
        {
            if (string.IsNullOrEmpty(Properties.Text))
            {
                return;
            }

            var font = Appearance.Font ?? Control.DefaultFont;
            var size = TextRenderer.MeasureText(Properties.Text, font);
            var offset = Properties.Offset ?? Point.Empty;
            var bounds = new Rectangle(offset.X, offset.Y, size.Width + 6, size.Height + 2);
            using (var path = new GraphicsPath())
            using (var brush = new SolidBrush(Appearance.BackColor.IsEmpty ? Color.Red : Appearance.BackColor))
            {
                var radius = bounds.Height;
                path.AddArc(bounds.X, bounds.Y, radius, radius, 90, 180);
                path.AddArc(bounds.Right - radius, bounds.Y, radius, radius, 270, 180);
                path.CloseFigure();
                graphics.SmoothingMode = SmoothingMode.AntiAlias;
                graphics.FillPath(brush, path);
            }

            TextRenderer.DrawText(graphics, Properties.Text, font, bounds, Appearance.ForeColor.IsEmpty ? Color.White : Appearance.ForeColor, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
        }
    }

    public class BadgeProperties
    {
        public string Text { get; set; }

        /// <summary>Where the badge is drawn on its target; null: the top left corner.</summary>
        public Point? Offset { get; set; }
    }
}
