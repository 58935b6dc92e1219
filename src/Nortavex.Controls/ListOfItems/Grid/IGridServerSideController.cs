/*
 * Contract for a grid whose data comes from the server side. It refreshes data from refresh info
 * and loads more rows, and it reports which fields can be filtered or sorted. It also builds a
 * column's filter info and returns the selectable values for a browse filter.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using DevExpress.Data;
using Nortavex.Controls.SelectionItem;

namespace Nortavex.Controls.ListOfItems.Grid
{
    public interface IGridServerSideController
    {
        int TopItemCount { get; }

        Task RefreshData(IInteractive interactive, GridServerSideRefreshDataInfo info);

        Task MoreRows(IInteractive interactive);

        ICollection<string> GetFilterableFieldNames();

        ICollection<string> GetSortableFieldNames();

        BaseGridColumnFilterInfo GetGridColumnFilterInfo(IInteractive interactive, string fieldName);

        ICollection<SelectableItemInfo> SelectItems(IInteractive interactive, GridColumnBrowseFilterInfo info);
    }
}
