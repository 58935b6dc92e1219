/*
 * Turns a menu item with children into one ribbon page group, placed by the item's ribbon hints.
 * The group gets a button for each enabled, captioned leaf child. Children that have their own
 * children get no button here.
 */
using DevExpress.XtraBars;
using DevExpress.XtraBars.Ribbon;
using OblaTec.BW2Browser.Tools;
using Debug = System.Diagnostics.Debug;

namespace Nortavex.Controls.Navigation
{
    internal class ActionGroupElement : RibbonElement
    {
        public ActionGroupElement(RibbonControl owner, RibbonMenuItemCollection menuItemCollection) :
            base(owner, menuItemCollection)
        {
        }
        public override void Add(string rootKey, MenuItem mi)
        {
            MenuItem[] children = mi.GetChildren();
            if (children != null && children.Length > 0)
            {
                // The group is looked up or created only once at least one child exists, so a
                // childless item leaves the ribbon unchanged.
                RibbonPageGroup pageGroup = GetPageGroup(mi);

                foreach (MenuItem child in children)
                {
                    if (child.Enabled && !string.IsNullOrEmpty(child.CaptionKey))
                    {
                        if (child.GetChildren() == null || child.GetChildren().Length == 0)
                        {
                            BarButtonItem barItem = CreateButtonItem(rootKey, child, true);
                            if (barItem != null)
                            {
                                pageGroup.ItemLinks.Add(barItem);
                            }
                        }
                    }
                }
            }
        }
    }
}
