/*
 * Adds a menu item as one drop-down submenu in the page group chosen by its ribbon hints, with
 * each captioned child as a button inside it.
 */
using DevExpress.Utils.Drawing;
using DevExpress.XtraBars;
using DevExpress.XtraBars.Ribbon;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Controls.Navigation
{
    internal class ReportsElement : RibbonElement
    {
        DevExpress.XtraBars.BarSubItem m_BarItem;

        public ReportsElement(RibbonControl owner, RibbonMenuItemCollection menuItemCollection) :
            base(owner, menuItemCollection)
        {
           
        }

        public override void Add(string rootKey, MenuItem mi)
        {
            RibbonPageGroup group = GetPageGroup(mi);
            BarSubItem barItem = CreateSubItem(rootKey, mi, true);            
            // Null means the submenu was already registered, so no second link is added.
            if (barItem != null)
            {
                group.ItemLinks.Add(barItem);
            }
        }
    }
}
