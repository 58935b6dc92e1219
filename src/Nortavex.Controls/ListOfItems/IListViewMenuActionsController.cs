/*
 * Menu actions controller that also yields menu pages for the given selected list items.
 */
using System.Collections.Generic;
using Nortavex.BW2Client.Extensions.MenuActions;
using Nortavex.Controls.MenuActions;

namespace Nortavex.Controls.ListOfItems
{
    public interface IListViewMenuActionsController : IMenuActionsController
    {
        IEnumerable<MenuActionsPageInfo> GetPages(IEnumerable<object> selectedItems);
    }
}
