/*
 * Places a menu item's button on the ribbon. The two-argument Add forwards with no drop-down. The
 * three-argument Add skips items with an empty caption, picks a page group, and links the button
 * created by the base class into that group.
 */
using DevExpress.XtraBars;
using DevExpress.XtraBars.Ribbon;
using DevExpress.XtraBars.Ribbon.ViewInfo;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Controls.Navigation
{
	internal class PageGroupElement : RibbonElement
	{
		public PageGroupElement(RibbonControl owner, RibbonMenuItemCollection menuItemCollection) : base(owner, menuItemCollection)
		{
		}

		public override void Add(string rootKey, MenuItem mi)
		{
			Add(rootKey, mi, null);
		}

		public void Add(string rootKey, MenuItem mi, DropDownButtonMenuItem miDropDown)
		{
			if (!string.IsNullOrEmpty(mi.CurrentCaption))
			{
				RibbonPageGroup pageGroup = null;

				// Items without ribbon hints all go to the "general" group on the page looked up
				// as "main"/"Home". Hinted items get a group resolved from their hints. A null
				// button from CreateButtonItem leaves the group unchanged.
				if (!MenuItemRibbonHints.HasRibbonHints(mi))
				{
					RibbonPage homePage = GetPage("main", "Home");
					pageGroup = GetPageGroup(homePage, "general", GetTranslation("general"), null);
				}
				else
				{
					pageGroup = GetPageGroup(mi);
				}

				BarButtonItem btn;

				btn = CreateButtonItem(rootKey, mi, miDropDown, true);
				if (btn != null)
				{
					pageGroup.ItemLinks.Add(btn);
				}
			}
		}
	}
}
