/*
 * The main explorer surface. It exposes the current item, navigation state, repository and menu
 * data, and offers async actions to create, open and show items or reload the view.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

using OblaTec.BW2Browser.BusinessObjects;

using Nortavex.Controls.Explorer;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Common.Explorer
{
    public interface IExplorerController
    {
        BusinessItem Item { get; }
        ExplorerInfo Info { get; }
        IDictionary<string, NavigationItemInfo> LastActivatedItems { get; }
        IDictionary<string, string> LastActiveNavigationGroups { get; }
        IExplorerRepository Repository { get; }
        IUserCompanySiteController UserCompanySiteController { get; }
        /// <summary>
        /// Favorites keyed by a long id, each mapped to an int.
        /// </summary>
        IDictionary<long, int> FavoriteIds { get; }
        ICollection<MainMenuCategoryInfo> Categories { get; }

        MainMenuActionItemInfo GetActionOfCreate(long businessObjectId);
        Task CreateAndShowItem(long boId);
        /// <summary>
        /// Unlike CreateAndShowItem, this awaits a dialog and returns the dialog's result.
        /// </summary>
        Task<BusinessItem.BW2DialogResult> CreateAndShowDialog(long boId);
        Task OpenAndShowItem(ItemUniqueId itemId);
        void RefreshNavigationControl();
        Task ReloadView();
    }
}
