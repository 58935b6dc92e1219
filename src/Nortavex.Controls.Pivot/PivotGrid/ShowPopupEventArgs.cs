/*
 * Event data for a popup: a settable list of string key-value pairs.
 */
using System.Collections.Generic;

namespace Nortavex.Controls.Pivot.PivotGrid
{
    public class ShowPopupEventArgs : System.EventArgs
    {
        public List<KeyValuePair<string, string>> Items { get; set; }
    }
}
