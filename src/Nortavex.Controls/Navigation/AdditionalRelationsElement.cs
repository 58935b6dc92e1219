/*
 * Places a menu item's two child menus as drop-down submenus in a ribbon group. The group comes
 * from the item's ribbon hints or, without hints, from a fixed additional-relations group on the
 * relations page, whose captions are translated.
 */
using DevExpress.Utils.Drawing;
using DevExpress.XtraBars;
using DevExpress.XtraBars.Ribbon;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Controls.Navigation
{
    internal class AdditionalRelationsElement : RibbonElement
    {
        public AdditionalRelationsElement(RibbonControl owner, RibbonMenuItemCollection menuItemCollection) :
            base(owner, menuItemCollection)
        {
        }

        public override void Add(string rootKey, MenuItem mi)
        {
            RibbonPageGroup group = null;

                if (MenuItemRibbonHints.HasRibbonHints(mi))
                {
                    group = GetPageGroup(mi);
                }
                else
                {
                    group = GetPageGroup(GetPage("relations", GetTranslation("relations")), "additionalrelations", GetTranslation("additionalRelations"), null);
                }

                MenuItem[] children = mi.GetChildren();
                // Only the two-child case adds anything; with any other count the group is still
                // created but stays empty. A null from CreateSubItem means the submenu was already
                // registered, so no second link is added.
                if (children.Length == 2)
                {
                    BarSubItem barItem = CreateSubItem(rootKey, children[0], true);
                    if (barItem != null)
                    {
                        group.ItemLinks.Add(barItem);
                    }

                    barItem = CreateSubItem(rootKey, children[1], true);
                    if (barItem != null)
                    {
                        group.ItemLinks.Add(barItem);
                    }
                }
            

        }
    }
}
