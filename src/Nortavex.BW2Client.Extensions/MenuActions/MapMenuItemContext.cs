using System.Collections.Generic;

namespace Nortavex.BW2Client.Extensions.MenuActions;

/// <summary>
/// Provides context for building main menu items.
/// </summary>
internal class MapMenuItemContext(IDictionary<string, MenuActionsPageInfo> pages, IMenuItemsProvider provider)
{
    /// <summary>
    /// Gets Ribbon pages to be filled by main menu items.
    /// </summary>
    public IDictionary<string, MenuActionsPageInfo> Pages { get; } = pages;

    /// <summary>
    /// Gets menu items provider.
    /// </summary>
    public IMenuItemsProvider Provider { get; } = provider;
}
