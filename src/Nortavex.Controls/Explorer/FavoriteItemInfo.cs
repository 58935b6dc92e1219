/*
 * Pairs a navigation item with its sort order and an asynchronous open action.
 */
using System;
using System.Threading.Tasks;

namespace Nortavex.Controls.Explorer
{
    internal class FavoriteItemInfo
    {
        public NavigationItemInfo NavigationItem { get; set; }
        public int Order { get; set; }

        public Func<Task> OpenAction { get; set; }
    }
}
