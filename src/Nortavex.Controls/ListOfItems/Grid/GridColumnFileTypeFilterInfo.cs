/*
 * Holds the selectable items a file-type column filter offers.
 */
using System.Collections.Generic;
using Nortavex.Controls.SelectionItem;

namespace Nortavex.Controls.ListOfItems.Grid
{
    public class GridColumnFileTypeFilterInfo : BaseGridColumnFilterInfo
    {
        public ICollection<SelectableItemInfo> Items { get; set; }
    }
}
