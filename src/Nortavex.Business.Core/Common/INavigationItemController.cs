/*
 * Declares a navigation item controller with async access to its view and item folders. It also
 * covers showing a folder view, replacing the folder list, saving and loading a folder splitter
 * position per interactive, and Dispose.
 */
using OblaTec.BW2Browser;
using System.Threading.Tasks;
using Nortavex.Controls.Explorer;

namespace Nortavex.Business.Common
{
        public interface INavigationItemController
        {
            Task<INavigationItemView> GetView();

            Task<NavigationItemFolderList> GetItemFolders(IInteractive interactive);

            Task SetFolderViewForShow(IInteractive interactive, NavigationItemFolderInfo folder);

            NavigationItemFolderList SetItemFolders(System.Collections.Generic.IEnumerable<NavigationItemFolderInfo> list);

            void SaveFolderSplitterPosition(IInteractive interactive, int? value);

            int? LoadFolderSplitterPosition(IInteractive interactive);

            void Dispose();
        }
}
