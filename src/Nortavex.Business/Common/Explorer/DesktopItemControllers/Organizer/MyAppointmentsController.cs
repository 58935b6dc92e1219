/*
 * Feeds the my-desk appointments widget by building a view-info object that gives the view
 * callbacks for loading rows, opening, reminding, finishing and creating items, and for reading
 * and saving per-user widget settings under one key. Init must run first, because it creates the
 * date filter that the row query reads. GetDesktopItem then initializes the injected desktop item
 * with that view info and wraps it for the desk. Rows come from one SQL query over the current
 * user's active appointments and absences in the chosen date range, ordered by start date.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.Activities;
using static Nortavex.Business.Constants.Organization;
using Nortavex.Controls.Explorer;
using Nortavex.Controls.Explorer.DesktopItemViews;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;
using Nortavex.Controls.Explorer.DesktopItemViews.Organizer;
using Nortavex.ObjectModel;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using OblaTec.BusinessSuite;

namespace Nortavex.Business.Common.Explorer.DesktopItemControllers.Organizer
{
    /// <summary>
    /// My Appointment widget on the my desk page.
    /// </summary>
    internal class MyAppointmentsController : MyDeskBaseController<MyAppointmentsViewInfo, MyAppointmentsItemInfo>, IMyAppointmentsController
    {
        /// <summary>
        /// The load and save callbacks in GetInfo both use this key, so settings the widget writes
        /// are read back from the same place.
        /// </summary>
        private const string WidgetSettingsKey = "MyAppointments_WidgetUserSetting";
        /// <summary>
        /// Injected view; it is initialized again with fresh view info each time GetDesktopItem
        /// runs.
        /// </summary>
        private readonly IMyAppointmentsDesktopItem desktopItem;
        /// <summary>
        /// The date filter controller.
        /// </summary>
        private ControllerFilter dateFilter;

        /// <summary>
        /// Business object guid of the item.
        /// </summary>
        protected override string ItemBOGuid => Business.Constants.Activities.Objects.Appointment.Guid;

        /// <summary>
        /// Business object id of the widget.
        /// </summary>
        protected override long BusinessObjectId => Business.Constants.Organization.Objects.CalendarView.Id;

        public MyAppointmentsController(IMyAppointmentsDesktopItem desktopItem)
        {            
            this.desktopItem = desktopItem;           
        }

        /// <summary>
        /// Creates the date filter and initializes the base controller.
        /// </summary>
        /// <param name="businessItem">Setup object of the widget.</param>
        /// <returns>Initialized controller object.</returns>
        public override async Task<IDesktopItemController<MyAppointmentsViewInfo>> Init(BusinessItem businessItem, DesktopItemDataProvider dataProvider)
        {
            // GetItems reads the TOP limit and the per-range SQL conditions from dateFilter, so
            // the filter is built from the portal here, before the base Init, and a new one
            // replaces it on every Init call.
            dateFilter = new ControllerFilter(businessItem.Portal);
            return await base.Init(businessItem, dataProvider);
        }

        /// <summary>
        ///  Get Data and information about the desktop item appearance.
        /// </summary>        
        protected override DesktopItemInfo GetDesktopItem(NavigationItemInfo navigationItem)
        {
            // The view gets its callbacks and captions before it is wrapped, so the returned item
            // already carries a ready view.
            desktopItem.Init(GetInfo());
            return new DesktopItemInfo(desktopItem, navigationItem)
            {
                Text = BusinessItem.Portal.Translation.GetTranslationText("Widgets.MyDesk.MyAppointmentsCaption"),
                ItemGuid = ItemBOGuid
            };
        }

        /// <summary>
        /// Widget item information.
        /// </summary>
        private MyAppointmentsViewInfo GetInfo()
        {
            // The same translated text serves as RemindActionText and as the caption of the first
            // item action, so the two always match.
            var remindInTime = BusinessItem.Portal.Translation.GetTranslationText("RemindIn15Minutes");
            // ItemActions maps each menu caption to the handler that is called with the
            // interactive object and the chosen row. AbsenceBOID is passed along because GetItems
            // returns rows of both the appointment and absence types.
            return new MyAppointmentsViewInfo
            {
                BusinessItem = BusinessItem,
                GetItemsFunc = GetItems,
                FilterCaptions = GetDefaultFilters(),
                OpenItemAction = OpenItem,
                RemindActionText = remindInTime,
                ItemActions = new Dictionary<CaptionInfo, Func<IInteractive, MyAppointmentsItemInfo, Task>>
                {
                    { new CaptionInfo(){Text = remindInTime,
                        Image = BusinessItem.Portal.Images.GetImage("AdmReminder", new Size(16, 16), OblaTec.BW2Browser.ImageCache.MatchingRule.Exact)},
                                RemindItem },
                    { new CaptionInfo(){Text = BusinessItem.Portal.Translation.GetTranslationText("MarkAsComplete"),
                        Image = BusinessItem.Portal.Images.GetImage("WidgetStatusCompleted", new Size(16, 16), OblaTec.BW2Browser.ImageCache.MatchingRule.Exact)},
                                FinishItem }
                },
                CreateCallAction = CreateItem,
                CreateCallCaption = new CaptionInfo
                {
                    Text = string.Empty,
                    Image = BusinessItem.Portal.Images.GetImage("WidgetAddItem", new Size(16, 16), OblaTec.BW2Browser.ImageCache.MatchingRule.Exact)
                },
                FilterIcon = BusinessItem.Portal.Images.GetImage("WidgetFilter", new Size(16, 16), OblaTec.BW2Browser.ImageCache.MatchingRule.Exact),
                ContextButtonImage = BusinessItem.Portal.Images.GetImage("MenuMoreV", new Size(16, 16), OblaTec.BW2Browser.ImageCache.MatchingRule.Exact),
                AbsenceBOID = Business.Constants.Organization.Objects.Absence.Id,
                GetWidgetSettingsFunc = () => this.GetWidgetSettings<MyAppointmentsSettingsInfo>(WidgetSettingsKey),
                SaveWidgetSettingsAction = (settObj) => this.SaveWidgetSettings(settObj, WidgetSettingsKey)
            };
        }

        /// <summary>
        /// Get items of the widget.
        /// </summary>
        /// <param name="interactive">Interactive object to provide database querying.</param>
        /// <param name="filterKind">Date filter option from the dropdown.</param>
        /// <returns>Item collection to show on the widget.</returns>
        private async Task<ICollection<MyAppointmentsItemInfo>> GetItems(IInteractive interactive, DateRangeFilter filterKind)
        {
            // The date condition is looked up by the filter kind picked in the dropdown, and the
            // user id keeps only activities assigned to the current user. Rows in the recycle bin
            // and rows still awaiting import activation are dropped in the join. Doubled braces
            // become single braces in an interpolated string, so a literal status placeholder
            // stays in the text that goes through BusinessItem.ReplaceSQL.
            var itemSql = $@"SELECT TOP {dateFilter.TopRestriction} Activity_ID, Activity_BOID, Activity_Subject, Activity_DateStart, Activity_DateEnd
FROM terpActivities
JOIN terpActivities2 ON Activity_ID = Activity2_ID
AND Activity_RecycleBin=0
AND Activity_ImportRequiresActivation=0
LEFT JOIN tbw2Items ON Item_ID = Activity_Item_ID
WHERE
{dateFilter.DateSqlConditions[filterKind]} AND
Activity_BOID IN ({Business.Constants.Activities.Objects.Appointment.Id}, {Business.Constants.Organization.Objects.Absence.Id})
AND 
Activity_AssignedTo_Personnel_ID = {BusinessItem.Portal.User.ID}
AND
([{{SQLTemplate.Activities.WhereStatusActive}}])
ORDER BY Activity_DateStart";

            var rows = (await BusinessItem.Portal.GetTableAsync(BusinessItem.ReplaceSQL(itemSql))).GetTableRows();
            // Activity_BOID is kept per row, so each ItemUniqueId tells an appointment from an
            // absence. The null-conditional ToString leaves Subject null for a null cell.
            return rows.Select(row => new MyAppointmentsItemInfo
            {
                ItemId = new ItemUniqueId(Convert.ToInt64(row["Activity_ID"]), Convert.ToInt64(row["Activity_BOID"])),
                Subject = row["Activity_Subject"]?.ToString(),
                StartDate = Convert.ToDateTime(row["Activity_DateStart"]),
                EndDate = Convert.ToDateTime(row["Activity_DateEnd"])
            }).ToList();
        }        
    }
}
