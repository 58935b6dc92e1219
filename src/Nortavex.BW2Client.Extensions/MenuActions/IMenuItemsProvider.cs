using System.Collections.Generic;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.BW2Client.Extensions.MenuActions
{
    /// <summary>
    /// Provides an interface to fetch collection of available menu items
    /// </summary>
    public interface IMenuItemsProvider
    {
        /// <summary>
        /// Gets menu items from underlying source e.g sideline menu items
        /// </summary>
        /// <returns><see cref="MenuItem"/> collection</returns>
        IEnumerable<MenuItem> GetMenuItems();
        /// <summary>
        /// Gets latest version of the menu item given its internal ID
        /// </summary>
        MenuItem GetActual(MenuItem item);
        /// <summary>
        /// Gets children of the menu item
        /// </summary>
        IEnumerable<MenuItem> GetChildren(MenuItem menuItem);
    }
}
