/*
 * Adds a property-change menu item to the relations page as a minimizable page group named from
 * the item's key and caption, without ribbon hints. Children that have their own children become
 * submenus, and captioned leaf children become buttons.
 */
using DevExpress.Utils.Drawing;
using DevExpress.XtraBars;
using DevExpress.XtraBars.Ribbon;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Controls.Navigation
{
    internal class PropertyChangeElement : RibbonElement
    {
        public PropertyChangeElement(RibbonControl owner, RibbonMenuItemCollection menuItemCollection) :
            base(owner, menuItemCollection)
        {
        }

        public override void Add(string rootKey, MenuItem mi)
        {
            RibbonPageGroup pageGroup = GetPageGroup(GetPage("relations", GetTranslation("relations")),
                                                     mi, null);
            // Set on every call, so it also applies when the group already existed.
            pageGroup.AllowMinimize = true;
            MenuItem[] children = mi.GetChildren();
            foreach (MenuItem child in children)
            {
                MenuItem[] grandChildren = child.GetChildren();
                // A child with children becomes a submenu even if its caption is empty; a leaf is
                // shown only when its current caption is non-empty.
                if (grandChildren != null && grandChildren.Length > 0)
                {
                    AddListItem(rootKey, child, pageGroup);
                }
                else if (!string.IsNullOrEmpty(child.CurrentCaption))
                {
                    AddButtonItem(rootKey, child, pageGroup);
                }
            }
        }

        private void AddListItem(string rootKey, MenuItem mi, RibbonPageGroup pageGroup)
        {
            // Passing false for skipEmptyCaptions keeps grandchildren without a caption key. False
            // for showGlyph leaves glyph loading to the lines below, which set the 16 and 32 pixel
            // images only on a newly created item.
            BarSubItem barItem = CreateSubItem(rootKey, mi, true, false);
            if (barItem != null)
            {
                barItem.Glyph = ResolvePicture(mi.PictureID, new System.Drawing.Size(16, 16));
                barItem.LargeGlyph = ResolvePicture(mi.PictureID, new System.Drawing.Size(32, 32));
                pageGroup.ItemLinks.Add(barItem);
            }
        }

        private void AddButtonItem(string rootKey, MenuItem mi, RibbonPageGroup pageGroup)
        {
            BarButtonItem barItem = CreateButtonItem(rootKey, mi, false);
            if (barItem != null)
            {
                barItem.Glyph = ResolvePicture(mi.PictureID, new System.Drawing.Size(16, 16));
                barItem.LargeGlyph = ResolvePicture(mi.PictureID, new System.Drawing.Size(32, 32));
                pageGroup.ItemLinks.Add(barItem);
            }
        }
    }
}
