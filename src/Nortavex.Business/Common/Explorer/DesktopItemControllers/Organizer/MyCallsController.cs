/*
 * Runs the calls widget on the desk. It builds a MyCallsViewInfo whose callbacks let the view
 * load, open, create and act on telephone call activities, then passes that info to the injected
 * desktop item. Init must run first, because it creates the ControllerFilter that GetItems reads
 * for the row limit and for the SQL date condition of each range. GetItems runs one query for the
 * current user's active calls that are not in the recycle bin. DoCall opens the chosen call, shows
 * it, dials it and then closes it.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using static Nortavex.Business.Constants.Activities;
using Nortavex.Controls.Explorer;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;
using Nortavex.Controls.Explorer.DesktopItemViews.Organizer;
using Nortavex.ObjectModel;
using System;
using System.Drawing;
using OblaTec.BusinessSuite.Activities;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.BW2Client.Extensions;
using System.Threading.Tasks;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Business.Common.Explorer.DesktopItemControllers.Organizer
{
    /// <summary>
    /// Represents the controller for the desktop.MyCalls widget
    /// </summary>
    internal class MyCallsController : MyDeskBaseController<MyCallsViewInfo, MyCallsItemInfo>, IMyCallsController
    {
        /// <summary>
        /// Both the settings read callback and the settings save callback in GetInfo use this key,
        /// so they always address the same stored entry.
        /// </summary>
        private const string WidgetSettingsKey = "MyCalls_WidgetUserSetting";
        private readonly IMyCallsDesktopItem desktopItem;
        /// <summary>
        /// It is created in Init rather than in the constructor because it needs the portal from
        /// the business item, so it stays null until Init runs.
        /// </summary>
        private ControllerFilter dateFilter;

        #region Protected properties

        /// <summary>
        /// GetDesktopItem also copies this value into the DesktopItemInfo as ItemGuid.
        /// </summary>
        protected override string ItemBOGuid => Objects.TelephoneCall.Guid;

        protected override long BusinessObjectId => Objects.MyTasks.Id;

        #endregion


        #region ctor
        public MyCallsController(IMyCallsDesktopItem desktopItem)
        {
            this.desktopItem = desktopItem;
        }
        public override async Task<IDesktopItemController<MyCallsViewInfo>> Init(OblaTec.BW2Browser.BusinessObjects.BusinessItem businessItem, DesktopItemDataProvider dataProvider)
        {
            // The filter is assigned before base.Init runs, so it already exists while the base
            // initialization is in progress.
            dateFilter = new ControllerFilter(businessItem.Portal);

            return await base.Init(businessItem, dataProvider);
        }
        #endregion

        #region Protected methods

        protected override DesktopItemInfo GetDesktopItem(NavigationItemInfo navigationItem)
        {
            // Each time a desktop item is requested, the view is given a fresh view info whose
            // callbacks are bound to this controller.
            desktopItem.Init(GetInfo());
            return new DesktopItemInfo(desktopItem, navigationItem)
            {
                Text = BusinessItem.Portal.Translation.GetTranslationText("Widgets.MyDesk.MyCallsCaption"),
                ItemGuid = ItemBOGuid
            };
        }


        #endregion       

        #region Private methods

        /// <summary>
        /// Each ItemActions entry pairs a translated caption and a 16x16 image with the handler
        /// that runs against the selected call.
        /// </summary>
        private MyCallsViewInfo GetInfo() => new MyCallsViewInfo
        {
            BusinessItem = this.BusinessItem,
            GetItemsFunc = GetItems,
            FilterCaptions = GetDefaultFilters(),
            OpenItemAction = OpenItem,
            ItemActions = new Dictionary<CaptionInfo, Func<IInteractive, MyCallsItemInfo, Task>>{{new CaptionInfo
            {
                Text = BusinessItem.Portal.Translation.GetTranslationText("Widgets.MyCalls.Call"),
                Image = BusinessItem.Portal.Images.GetImage("PhoneOut", new Size(16, 16), ImageCache.MatchingRule.BestMatch)
            }, DoCall}, { new CaptionInfo { 
                    // Choosing this caption runs RemindItem on the selected call.
                    Text=BusinessItem.Portal.Translation.GetTranslationText("RemindIn15Minutes"),
                    Image = BusinessItem.Portal.Images.GetImage("AdmReminder", new Size(16,16), ImageCache.MatchingRule.BestMatch)
                }, RemindItem}, {new CaptionInfo {
                            // Choosing this caption runs FinishItem on the selected call.
                            Text = BusinessItem.Portal.Translation.GetTranslationText("MarkAsComplete"),
                            Image =  BusinessItem.Portal.Images.GetImage("WidgetStatusCompleted", new Size(16,16), ImageCache.MatchingRule.BestMatch ) },
                            FinishItem
                }},
            

            CreateCallAction = CreateItem,
            CreateCallCaption = new CaptionInfo { Text = string.Empty, Image = BusinessItem.Portal.Images.GetImage("WidgetAddItem", new Size(16, 16), ImageCache.MatchingRule.BestMatch) },
            FilterIcon = BusinessItem.Portal.Images.GetImage("WidgetFilter", new Size(16, 16), ImageCache.MatchingRule.BestMatch),
            ContextButtonImage = BusinessItem.Portal.Images.GetImage("MenuMoreV", new Size(16, 16), ImageCache.MatchingRule.BestMatch),
            GetWidgetSettingsFunc = () => this.GetWidgetSettings<MyCallsSettingsInfo>(WidgetSettingsKey),
            SaveWidgetSettingsAction = (settObj) => this.SaveWidgetSettings(settObj, WidgetSettingsKey)
        };

        /// <summary>
        /// filterKind selects the SQL date condition. The result is a fully materialized list, so
        /// the view can enumerate it more than once.
        /// </summary>
        private async Task<ICollection<MyCallsItemInfo>> GetItems(IInteractive interactive, DateRangeFilter filterKind)
        {
            // Doubled braces come out of interpolation as single braces, so the literal
            // SQLTemplate placeholder reaches ReplaceSQL unchanged. LEFT JOINs keep calls that
            // have no account or no personnel contact. The row count is capped at
            // dateFilter.TopRestriction, and rows are ordered earliest start first. If filterKind
            // has no entry in DateSqlConditions, the indexer throws KeyNotFoundException.
            string sqlQuery =
$@"SELECT TOP {dateFilter.TopRestriction} Activity_ID, Activity_Subject, Activity_DateStart, Activity_To,
acc.Account_LastName AS CompanyName,
CONCAT(personCon.PersonnelContact_FirstName, ' ', personCon.PersonnelContact_LastName) as ContactFL
FROM terpActivities activ
LEFT JOIN terpAccounts acc on acc.Account_ID = activ.Activity_Account_Id
LEFT JOIN terpPersonnelsContacts personCon on personCon.PersonnelContact_ID = activ.Activity_PersonnelContact_ID
WHERE 
Activity_BOID = {Objects.TelephoneCall.Id}
AND
([{{SQLTemplate.Activities.WhereStatusActive}}])
AND
({dateFilter.DateSqlConditions[filterKind]})
AND
Activity_AssignedTo_Personnel_ID = {BusinessItem.Portal.User.ID}
AND Activity_RecycleBin = 0
ORDER BY Activity_DateStart";

            var result = await BusinessItem.Portal.GetTableAsync(BusinessItem.ReplaceSQL(sqlQuery, false, null));

            // The query returns only telephone-call activities, so each item ID pairs the row's
            // activity ID with the fixed TelephoneCall BOID.
            return result.GetTableRows().Select((row) =>
                new MyCallsItemInfo
                {
                    ItemId = new ItemUniqueId(Convert.ToInt64(row["Activity_ID"]), Objects.TelephoneCall.Id),
                    Subject = row["Activity_Subject"]?.ToString(),
                    CompanyName = row["CompanyName"]?.ToString(),
                    ContactFLName = row["ContactFL"]?.ToString(),
                    Start = Convert.ToDateTime(row["Activity_DateStart"]),
                    PhoneNumber = Convert.ToString(row["Activity_To"])
                }).ToList();
        }

        private async Task DoCall(IInteractive interactive, MyCallsItemInfo item)
        {
            // The variable is declared outside the try so that the finally block can close
            // whatever was opened.
            TelephoneCall telephoneCall = null;
            try
            {
                // If the opened item is not a TelephoneCall, the as cast yields null and Show
                // throws. The finally block still runs in that case.
                telephoneCall = BusinessItem.OpenItem(item.ItemId.Id, item.ItemId.Boid, BusinessItem.OpenStyle.Normal) as TelephoneCall;
                telephoneCall.Show();
                telephoneCall.DoCall();
            }
            finally
            {
                // Closing happens even when Show or DoCall throws, and the exception still
                // propagates to the caller.
                if (!BusinessItem.IsNullOrClosed(telephoneCall))
                {
                    telephoneCall.Close();
                }
            }

            // The body is synchronous. Awaiting a completed task only satisfies the async
            // signature that the ItemActions delegate type requires.
            await Task.CompletedTask;
        }
        #endregion
    }
}
