/*
 * Lets a TreeList's built-in context menu show custom captions and images for its full collapse,
 * full expand, collapse and expand commands. InitCollapseExpandMenuItems attaches a
 * PopupMenuShowing handler that walks the menu items whenever the menu is about to show. It
 * matches each item by its TreeListStringId tag and applies the corresponding IMenuItemInfo.
 */
using System;
using System.Drawing;
using DevExpress.XtraTreeList;
using DevExpress.XtraTreeList.Localization;
using Nortavex.Utils;

namespace Nortavex.Controls.Helpers
{
    internal static class TreeListHelper
    {
        public static void InitCollapseExpandMenuItems(this TreeList treeList, IMenuItemInfo fullCollapseInfo, IMenuItemInfo fullExpandInfo, IMenuItemInfo collapseInfo, IMenuItemInfo expandInfo)
        {
            if (treeList == null)
            {
                throw new ArgumentNullException(nameof(treeList));
            }
            treeList.PopupMenuShowing += (s, e) =>
            {
                // A menu that has already been suppressed is left untouched.
                if (!e.Allow)
                {
                    return;
                }

                foreach (DevExpress.Utils.Menu.DXMenuItem item in e.Menu.Items)
                {
                    // Items without a TreeListStringId tag are skipped.
                    if (item.Tag != null && item.Tag is TreeListStringId tag)
                    {
                        // A tag outside the four cases, or a null info argument, leaves the item
                        // unchanged.
                        IMenuItemInfo info = null;
                        switch (tag)
                        {
                            case TreeListStringId.PopupMenuFullCollapseItem:
                                info = fullCollapseInfo;
                                break;
                            case TreeListStringId.PopupMenuFullExpandItem:
                                info = fullExpandInfo;
                                break;
                            case TreeListStringId.PopupMenuCollapseItem:
                                info = collapseInfo;
                                break;
                            case TreeListStringId.PopupMenuExpandItem:
                                info = expandInfo;
                                break;
                        }

                        if (info != null)
                        {
                            // An empty text keeps the default caption.
                            if (!info.Text.IsEmpty())
                            {
                                item.Caption = info.Text;
                            }
                            if (info.Image != null)
                            {
                                // ImageUri and SvgImage are cleared so that only the given raster
                                // image is set on the item.
                                item.ImageOptions.ImageUri = null;
                                item.ImageOptions.SvgImage = null;
                                item.ImageOptions.Image = info.Image;
                            }
                        }
                    }
                }
            };
        }
    }
}
