/*
 * Maps New items: a plain item becomes one button in the New group, while each entry of a
 * drop-down becomes its own button whose action selects that entry on the live drop-down before
 * clicking it.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.BW2Client.Extensions.MenuActions
{
    /// <summary>
    /// Create New menu item with DropDown items
    /// </summary>
    class DropDownMenuItemMapper : MenuItemBaseMapper 
    {
        public DropDownMenuItemMapper(Portal portal) : base(portal)
        {
        }

        public override void MapItem(MapMenuItemContext context, MenuItem menuItem, string path = null)
        {
            if (!(menuItem is DropDownButtonMenuItem dropDownItem))
            {
                menuItem["RibbonProperties"] = "minimize=0;reduce=0;group=New;groupText=New";
                CheckBarButtonItem(context, menuItem);
                return;
            }
            foreach (var childItem in dropDownItem.DropDownItems)
            {
                // This string leaves out reduce=0, so a New group first created from a drop-down
                // entry keeps AllowReduce unset.
                childItem["RibbonProperties"] = "minimize=0;group=New;groupText=New";
                CheckBarButtonItem(context,childItem, dropDownItem: dropDownItem);
            }
        }

    }
}
