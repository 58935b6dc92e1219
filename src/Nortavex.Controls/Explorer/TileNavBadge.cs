/*
 * Draws a count badge over one button of a tile navigation pane. RefreshItem sets a fixed back
 * color and takes the text from Info.BadgeCount, leaving it empty when the count is null. It then
 * places the badge at the button's glyph location shifted by a constant offset. That location is
 * read through reflection from a non-public Buttons field of the pane's view info, and if the
 * field, its list type or the button's entry is missing, the offset is null.
 */
using DevExpress.Utils.Drawing;
using DevExpress.Utils.VisualEffects;
using DevExpress.XtraBars.Navigation;
using DevExpress.XtraEditors;
using System.Drawing;
using System.Linq;
using System.Reflection;

namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// Показывает счетчик для элемента.
    /// </summary>
    internal class TileNavBadge : Badge
    {
        private const int OffsetX = 32;
        private const int OffsetY = 25;
        public NavButton NavButton { get; private set; }
        public MainMenuActionItemInfo Info { get; private set; }

        private TileNavPane TileNavPane
        {
            get
            {
                return TargetElement as TileNavPane;
            }
        }
        private readonly Color color = Color.FromArgb(238, 60, 59);

        public TileNavBadge(TileNavPane tileNavPane, NavButton navButton, MainMenuActionItemInfo info)
        {
            TargetElement = tileNavPane;
            NavButton = navButton;
            Info = info;
        }

        public void RefreshItem()
        {
            // Nothing is updated unless the target element is a TileNavPane.
            if (TileNavPane == null) return;

            Appearance.BackColor = color;
            Properties.Text = Info.BadgeCount?.ToString();

            var navButtonLocation = GetNavButtonLocation();

            Properties.Offset = GetOffset(navButtonLocation);
        }

        private Point? GetNavButtonLocation()
        {
            var viewInfoPropertyInfo = (TileNavPane.ViewInfo).GetType()
                .GetField("Buttons", BindingFlags.NonPublic | BindingFlags.Instance);

            if (viewInfoPropertyInfo == null) return null;

            var viewInfoPropertyValue = viewInfoPropertyInfo.GetValue(TileNavPane.ViewInfo);
            if (!(viewInfoPropertyValue is System.Collections.Generic.List<TileNavButtonViewInfo> viewInfoPropertyButtonList)) return null;

            var navButtonViewInfo = viewInfoPropertyButtonList.FirstOrDefault(i => i.Element == NavButton);
            if (navButtonViewInfo == null) return null;

            return navButtonViewInfo.GlyphBounds.Location;
        }

        private Point? GetOffset(Point? source)
        {
            if (!source.HasValue) return source;
            // Example: a glyph at (100, 10) gives an offset of (132, 35).
            return new Point(source.Value.X + OffsetX, source.Value.Y + OffsetY);
        }
    }
}
