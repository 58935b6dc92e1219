/*
 * Pairs a grid column field name with the selected item filtering it.
 */
using Nortavex.Controls.SelectionItem;

namespace Nortavex.Controls.ListOfItems.Grid
{
    interface IGridColumnSelectionFilter
    {
        string FieldName { get; set; }

        SelectableItemInfo Value { get; set; }
    }
}
