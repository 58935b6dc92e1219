/*
 * Adds a context-menu action to a customizable preview that marks the selected activities as
 * having finished monitoring. The menu item passes the selected ids and boids to CloseObservation.
 * That method opens the items through the portal, sets Activity_MonitoringCompleted to 1 on each,
 * and then saves and closes them.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.Utils;
using Nortavex.BW2Client.Extensions;
using Newtonsoft.Json;
using Nortavex.Controls;
using Nortavex.Business.Preview;

namespace Nortavex.BusinessExtensions.Activities
{
    public class DelegatedTasks : CustomizablePreview
    {
        #region Methods

        protected override ICollection<MenuItemInfo> GetMenuItems()
        {
            return new List<MenuItemInfo>()
            {
                new ActionMenuItemInfo
                {
                    Key="CloseObservation",
                    CaptionKey="CloseObservation",
                    PictureKey="status_completed",
                    IsThereContextMenu=true,
                    IsVisibleFunc=i=> { return i; },
                    ActionTask=CloseObservation
                }
            };
        }
        private async Task CloseObservation(long[] ids, long[] boids)
        {
            // With an empty selection nothing is opened or saved.
            if (ids.IsEmpty())
                return;

            var activities = Portal.OpenItems(ids, boids);
            try
            {
                foreach (var activity in activities)
                    activity.Properties["Activity_MonitoringCompleted"].Value = 1;
            }
            finally
            {
                // Runs in finally, so the opened items are saved and closed even if setting a
                // property throws part way through the loop.
                Portal.SaveAndCloseItems(activities);
            }

            // Awaits an already completed task, so all of the work above runs synchronously.
            await Task.FromResult<object>(null);
        }
        #endregion
    }
}
