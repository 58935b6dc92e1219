/*
 * Gives the task view preview a single menu entry for showing series tasks. Its keys name the
 * caption, tooltip and picture resources, and ItemGuid is passed as given.
 */
using System.Collections.Generic;

using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BusinessSuite.Activities;

using Nortavex.ObjectModel;
using Nortavex.Previews.Models;

namespace Nortavex.Business.Preview.Activity.PotalTask
{
    /// <summary>
    /// Task view preview with a menu item for showing series tasks.
    /// </summary>
    public class Tasks : CustomizablePreview
    {
        protected override System.Collections.Generic.ICollection<MenuItemInfo> GetMenuItems()
        {
            return new List<MenuItemInfo>
            {
                new ShowingMenuItemInfo
                {
                    // IsVisibleFunc ignores its isActive argument, so the entry is visible in
                    // every state.
                    Key = "ShowSerieTasks",
                    CaptionKey = "ShowSerieTasks",
                    PictureKey = "appointment_series",
                    ToolTipKey = "TTTShowSerieTasks",
                    ItemGuid = "10eed2f8-693a-4b1c-b510-502ecb9e258c",
                    IsVisibleFunc = (isActive) => true
                }
            };
        }
    }
}
