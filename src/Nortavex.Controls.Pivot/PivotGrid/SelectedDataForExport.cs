/*
 * Holds the browse GUID, caption and distinct item values that OnViewDetailsMenuClick forwards in
 * ExportData.
 */
using System.Collections.Generic;

namespace Nortavex.Controls.Pivot.PivotGrid
{
    internal class SelectedDataForExport
    {
        public string BrowseGuid { get; set; }
        public string Caption { get; set; }
        public HashSet<object> Items { get; set; }
    }
}
