using OblaTec.BW2Browser;
using System.Collections.Generic;

namespace Nortavex.BW2Client.Extensions.MenuActions
{
    /// <summary>
    /// Provides an interface for constructing menu actions from available menu items 
    /// </summary>
    public interface IMenuItemsMapper
    {
        /// <summary>
        /// Initializes mapper
        /// </summary>
        /// <param name="portal"><see cref="Portal"/>Instance</param>
        void Init(Portal portal);
        /// <summary>
        /// Constructs menu actions from available menu items provided by the <paramref name="provider"/>.
        /// Mapping is solely dependent on <see cref="MenuActionsPageInfo"/> classes and attributes marking them
        /// </summary>
        /// <param name="provider"><see cref="IMenuItemsProvider"/> Instance</param>
        /// <returns><see cref="MenuActionsPageInfo"/> collection built from menu actions assigned to pages</returns>
        IEnumerable<MenuActionsPageInfo> GetMenuActionsPages(IMenuItemsProvider provider);
    }
}
