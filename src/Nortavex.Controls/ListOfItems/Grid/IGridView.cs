/*
 * Grid view contract built on IRowsView. It adds control over grouping, multi-selection read back
 * through GetSelected, and menu actions from a controller or a single page. It also takes a row
 * key field name and hooks for autoupdate and server-side filtering. GetContainerControl takes an
 * IGridContainerHost, the type whose ChangeFocusedItem moves focus to an item.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using Nortavex.BW2Client.Extensions;
using Nortavex.BW2Client.Extensions.Grid;
using Nortavex.BW2Client.Extensions.MenuActions;
using Nortavex.Controls.Preview;

namespace Nortavex.Controls.ListOfItems.Grid
{
    public interface IGridView : IRowsView
    {
        void InitControls();

        void DisableGrouping();

        void SetMultiSelection(bool value);

        IEnumerable<object> GetSelected();

        void InitMenuActions(IListViewMenuActionsController actionsController);

        void SetRowKeyFieldName(string rowKeyFieldName);

        ContainerControl GetContainerControl(IGridContainerHost host);

        void AddMenuActions(MenuActionsPageInfo page);

        void InitAutoupdate(IItemAutoupdateController autoupdateController);

        void InitServerSideFilter(IGridServerSideController serverSideController);
    }
}
