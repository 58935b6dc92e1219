/*
 * Pin context-menu entry: the icon and caption shown, plus the action run on the pin's item.
 */
using System;
using System.Drawing;

namespace Nortavex.Controls.Map
{
    public class OsmMapContextAction
    {
        public Image Icon { get; set; }

        public string Caption { get; set; }

        public Action<OsmMapModelItem> Action { get; set; }
    }
}
