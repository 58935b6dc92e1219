// Stand-in for DevExpress.Utils.AppearanceObject (no registry serves DevExpress): colours an
// element is painted with; a colour counts only when its Use flag in Options is set.
using System.Drawing;

namespace DevExpress.Utils
{
    public class AppearanceObject
    {
        /// <summary>The font elements are painted with unless their appearance sets one.</summary>
        public static Font DefaultFont { get; set; } = System.Windows.Forms.Control.DefaultFont;

        public Color BackColor { get; set; }

        public Color BackColor2 { get; set; }

        /// <summary>Points added to the font size the element is painted with.</summary>
        public int FontSizeDelta { get; set; }

        public FontStyle FontStyleDelta { get; set; }

        public Color BorderColor { get; set; }

        public Color ForeColor { get; set; }

        private Font font;

        /// <summary>The font set on this appearance, or <see cref="DefaultFont"/> while none is set.</summary>
        public Font Font
        {
            get { return font ?? DefaultFont; }
            set { font = value; }
        }

        public TextOptions TextOptions { get; } = new TextOptions();

        public AppearanceOptions Options { get; } = new AppearanceOptions();

        /// <summary>The picture painted in the element's background.</summary>
        public Image Image { get; set; }

        private int updateCount;

        /// <summary>Groups changes; the stand-in paints from the values when asked, so nothing waits.</summary>
        public void BeginUpdate()
        {
            updateCount++;
        }

        public void EndUpdate()
        {
            if (updateCount > 0)
            {
                updateCount--;
            }
        }

        public StringFormat GetStringFormat()
        {
            return TextOptions.GetStringFormat();
        }

        public StringFormat GetStringFormat(TextOptions defaults)
        {
            return TextOptions.GetStringFormat(defaults);
        }

        /// <summary>A brush of BorderColor.</summary>
        public Brush GetBorderBrush(DevExpress.Utils.Drawing.GraphicsCache cache)
        {
            return new SolidBrush(BorderColor);
        }
    }
}
