/*
 * Contract for the controller of one desktop item view type: an awaitable Init takes a business
 * item and a data provider and returns a controller, and GetDesktopItem builds a desktop item from
 * the given menu categories.
 */
using Nortavex.Controls.Explorer;

namespace Nortavex.Business.Common.Explorer.DesktopItemControllers
{
   using System.Collections;
   using System.Collections.Generic;
   using System.Threading.Tasks;
   using OblaTec.BW2Browser;
   using OblaTec.BW2Browser.BusinessObjects;

   internal interface IDesktopItemController<TViewInfo>
      where TViewInfo : DesktopItemViewInfo
   {
      Task<IDesktopItemController<TViewInfo>> Init(BusinessItem businessItem, DesktopItemDataProvider dataProvider);

      DesktopItemInfo GetDesktopItem(IEnumerable<MainMenuCategoryInfo> categories);
   }
}
