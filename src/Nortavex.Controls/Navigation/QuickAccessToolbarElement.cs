/*
 * Puts a single menu item as a button on the ribbon's quick access toolbar, either appended or
 * inserted at a given position.
 */
using DevExpress.XtraBars;
using DevExpress.XtraBars.Ribbon;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Controls.Navigation
{
    internal class QuickAccessToolbarElement : RibbonElement
    {
        public QuickAccessToolbarElement(RibbonControl owner, RibbonMenuItemCollection menuItemCollection) :
            base(owner, menuItemCollection)
        {
        }

        public override void Add(string rootKey, MenuItem mi)
        {
            BarButtonItem barItem = CreateButtonItem(rootKey, mi, true);
            if (barItem != null)
            {
                m_RibbonControl.Toolbar.ItemLinks.Add(barItem);
            }
        }

        /// <summary>
        /// When CreateButtonItem returns null for an item already registered, nothing is inserted,
        /// so no duplicate link appears.
        /// </summary>
        public override void Insert(string rootKey, int index, MenuItem mi)
        {
            BarButtonItem barItem = CreateButtonItem(rootKey, mi, true);
            if (barItem != null)
            {
                m_RibbonControl.Toolbar.ItemLinks.Insert(index, barItem);
            }
        }
    }
}
