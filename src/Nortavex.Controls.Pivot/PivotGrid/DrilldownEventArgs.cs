/*
 * Carries a drilldown's where-values dictionary, keeping the passed reference as is, without
 * copying or null checks.
 */
using System.Collections.Generic;

namespace Nortavex.Controls.Pivot.PivotGrid
{
    public class DrilldownEventArgs : System.EventArgs
    {
        public DrilldownEventArgs(Dictionary<string, object> whereValues)
        {
            WhereValues = whereValues;
        }

        public Dictionary<string, object> WhereValues { get; }
    }
}
