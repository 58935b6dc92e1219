/*
 * Builds the My Tasks widget, which lists the current user's active tasks that are not in the
 * recycle bin, for a chosen date range. Init creates the date filter from the portal before the
 * base Init runs. GetDesktopItem initialises the injected view with the description from GetInfo,
 * and the view calls GetItems with the selected range. GetItems turns that range into an SQL
 * condition through the date filter, caps the row count and maps each row to a task item with its
 * status text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Nortavex.BW2Client.Extensions;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.Controls.Explorer;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;
using Nortavex.Controls.Explorer.DesktopItemViews.Organizer;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Common.Explorer.DesktopItemControllers.Organizer
{
    class MyTasksController : MyDeskBaseController<MyTasksViewInfo, MyActivityItemInfo>, IMyTasksController,
        IDesktopItemController<MyTasksViewInfo>
    {
        private const string WidgetSettingsKey = "MyTasks_WidgetUserSetting";

        /// <summary>
        /// Injected view, initialised with the description from GetInfo inside GetDesktopItem.
        /// </summary>
        private readonly IMyTasksDesktopItem desktopItem;

        /// <summary>
        /// Used to create different restrictions for different periods of time.
        /// </summary>
        private ControllerFilter dateFilter;

        protected override long BusinessObjectId => Constants.Activities.Objects.MyTasks.Id;

        protected override string ItemBOGuid => Constants.Activities.Objects.Task.Guid;

        public MyTasksController(IMyTasksDesktopItem desktopItem)
        {
            this.desktopItem = desktopItem;
        }

        public override async Task<IDesktopItemController<MyTasksViewInfo>> Init(BusinessItem businessItem,
            DesktopItemDataProvider dataProvider)
        {
            // GetItems reads the row limit and the per-range date conditions from this filter, so
            // Init must run before any item query.
            dateFilter = new ControllerFilter(businessItem.Portal);
            return await base.Init(businessItem, dataProvider);
        }

        protected override DesktopItemInfo GetDesktopItem(NavigationItemInfo navigationItem)
        {
            desktopItem.Init(GetInfo());

            return new DesktopItemInfo(desktopItem, navigationItem)
            {
                Text = BusinessItem.Portal.Translation.GetTranslationText("Widgets.MyDesk.MyTasksCaption"),
                ItemGuid = ItemBOGuid,
            };
        }

        private MyTasksViewInfo GetInfo()
        {
            var viewInfo = new MyTasksViewInfo
            {
                BusinessItem = BusinessItem,
                GetItemsFunc = GetItems,

                // Captions.
                SubjectCaption = BusinessItem.Portal.Translation.GetTranslationText("Subject"),
                StartCaption = BusinessItem.Portal.Translation.GetTranslationText("Start"),
                EndCaption = BusinessItem.Portal.Translation.GetTranslationText("End"),
                FilterCaptions = GetDefaultFilters(),

                // Actions.
                OpenItemAction = OpenItem,
                CreateTaskCaption = new CaptionInfo
                {
                    Text = string.Empty,
                    Image = BusinessItem.Portal.Images.GetImage("WidgetAddItem", new System.Drawing.Size(16, 16))
                },
                CreateTaskAction = CreateItem,
                ItemActions = new Dictionary<CaptionInfo, Func<IInteractive, MyActivityItemInfo, Task>>
                {
                    {
                        new CaptionInfo
                        {
                            Text = BusinessItem.Portal.Translation.GetTranslationText("RemindIn15Minutes"),
                            Image = BusinessItem.Portal.Images.GetImage("AdmReminder", new System.Drawing.Size(16, 16))
                        },
                        RemindItem
                    },
                    {
                        new CaptionInfo
                        {
                            Text = BusinessItem.Portal.Translation.GetTranslationText("MarkAsComplete"),
                            Image = BusinessItem.Portal.Images.GetImage("WidgetStatusCompleted", new System.Drawing.Size(16, 16))
                        },
                        FinishItem
                    },
                },

                // Icons/images.
                FilterIcon = BusinessItem.Portal.Images.GetImage("WidgetFilter", new System.Drawing.Size(16, 16)),
                ContextButtonImage = BusinessItem.Portal.Images.GetImage("MenuMoreV", new System.Drawing.Size(16, 16)),

                GetWidgetSettingsFunc = () => GetWidgetSettings<MyTasksSettingsInfo>(WidgetSettingsKey),
                SaveWidgetSettingsAction = settObj => SaveWidgetSettings(settObj, WidgetSettingsKey),
            };

            return viewInfo;
        }

        /// <summary>
        /// Returns at most the filter's top count of tasks, ordered by start date with the earliest
        /// first.
        /// </summary>
        private async Task<ICollection<MyActivityItemInfo>> GetItems(IInteractive interactive,
            DateRangeFilter filterKind)
        {
            // Placeholder {0} is the row limit, {1} the task object ID, {2} the SQL date condition
            // for the chosen range and {3} the current user's ID. Doubled braces become single
            // braces after string.Format, so the active-status template placeholder reaches
            // BusinessItem.ReplaceSQL intact.
            var selectQuery = string.Format(@"SELECT TOP {0} Activity_ID, Activity_Subject, Activity_DateStart, Activity_DateEnd, Activity_Status_Dimension_ID
FROM terpActivities
WHERE 
Activity_BOID = {1}
AND
([{{SQLTemplate.Activities.WhereStatusActive}}])
AND
({2})
AND
Activity_AssignedTo_Personnel_ID = {3}
AND Activity_RecycleBin = 0
ORDER BY Activity_DateStart", dateFilter.TopRestriction, Constants.Activities.Objects.Task.Id,
                dateFilter.DateSqlConditions[filterKind], BusinessItem.Portal.User.ID);

            var combinedResult = await BusinessItem.Portal.GetTableAsync(BusinessItem.ReplaceSQL(selectQuery));

            var viewInfos = combinedResult.GetTableRows().Select(row =>
            {
                // A DateEnd that converts to DateTime's default value (midnight on 1 January of
                // year 1) is treated as having no end and stored as null.
                var dateEnd = Convert.ToDateTime(row["Activity_DateEnd"]);
                var statusID = Convert.ToInt64(row["Activity_Status_Dimension_ID"]);

                // The item ID combines the activity row ID with the task object's ID and GUID.
                var info = new MyActivityItemInfo
                {
                    ItemId =
                        new ItemUniqueId(Convert.ToInt64(row["Activity_ID"]), Constants.Activities.Objects.Task.Id,
                            Constants.Activities.Objects.Task.Guid),
                    Subject = row["Activity_Subject"]?.ToString(),
                    Start = Convert.ToDateTime(row["Activity_DateStart"]),
                    End = dateEnd == default(DateTime) ? default(DateTime?) : dateEnd,
                    StatusId = statusID,
                    Status = BusinessItem.Portal.Cache.GetItemTextMedium(statusID),
                };

                return info;
            }).ToList();

            return viewInfos;
        }
    }
}
