/*
 * Common data for selectable menu entries: a numeric identifier, a URI, a has-items flag and a
 * background colour.
 */
using Nortavex.Controls.Explorer;

namespace Nortavex.Controls.Explorer
{
    public abstract class MainMenuEntity : CaptionInfo
    {
        public long Id { get; set; }

        public string URI { get; set; }

        public bool HasItems { get; set; }

        public System.Drawing.Color BackColor { get; set; }
    }
}
