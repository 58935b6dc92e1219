using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using Nortavex.Utils;

namespace Nortavex.BW2Client.Extensions.MenuActions;

/// <summary>
/// Maps <see cref="MenuItem"/> to a radio bar button item.
/// </summary>
internal class RadioMenuItemMapper(Portal portal) : MenuItemBaseMapper(portal)
{
    public override void MapItem(MapMenuItemContext context, MenuItem menuItem, string path = null)
    {
        // Items without a caption and children of "Actions" get no radio button.
        if (menuItem.CurrentCaption.IsEmpty() || menuItem.Parent?.Key == "Actions")
        {
            return;
        }

        this.RadioBarButtonItem(context, menuItem, path);
    }
}
