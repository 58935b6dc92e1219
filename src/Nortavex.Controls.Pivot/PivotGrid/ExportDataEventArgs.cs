/*
 * Event data for an export: browse guid, caption and a set of items, all settable.
 */
using System.Collections.Generic;

namespace Nortavex.Controls.Pivot.PivotGrid
{
    public class ExportDataEventArgs : System.EventArgs
    {
        public string BrowseGuid { get; set; }
        public string Caption { get; set; }
        public HashSet<object> Items { get; set; }
    }
}
