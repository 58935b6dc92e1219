/*
 * Holds the border, fill, background and text colours of an organizer entry, taking them from the
 * skin's default calendar style when the constructor runs.
 */
using System.Drawing;
using OblaTec.BW2Browser.Skin;
using Microsoft.VisualBasic;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer
{
    public class StyleInfo
    {
        public Color BackGroundColor;
        public Color BorderColor = Color.Black;
        public Color BorderFillColor = Color.White;
        /// <summary>
        /// Never assigned in the constructor, so it stays empty for every skin.
        /// </summary>
        public string Icons = string.Empty;
        public Color TextColor = Color.Black;
        public ISkin skin;

        public StyleInfo(ISkin skin)
        {
            this.skin = skin;

            // With the default skin the field initialisers stay in effect and BackGroundColor
            // remains the default Color.
            if (
                Strings.InStr(this.skin.ControlSkin.ToString(), "BW2DefaultSkin", CompareMethod.Text) > 0)
                return;

            // Only the four colours are copied from the style; the skin's text is matched ignoring
            // case above.
            var style = this.skin.ControlSkin.GetCalendarStyle(CalendarIndication.Default);
            BorderColor = style.BorderColor;
            BorderFillColor = style.BorderFillColor;
            BackGroundColor = style.BackgroundColor;
            TextColor = style.TextColor;
        }
    }
}
