/*
 * Feeds the my-desk time records widget with the current user's service records for today and with
 * that user's work-time periods. Init builds the today condition that GetItems splices into its
 * SQL, so it must run before the widget loads rows. GetInfo gives the view callbacks for items and
 * actions, styles built from the injected skin, and a time-period callback. That callback loads
 * the user's employee calendar into a ResourceTimePeriodProvider and maps its reason-keyed periods
 * onto the view's own period types. Each row becomes an item whose subject is its time span and
 * whose description combines project, product text and remarks.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.CustomerServices;
using static Nortavex.Business.Constants.Organization;
using Nortavex.Controls.Explorer;
using Nortavex.Controls.Explorer.DesktopItemViews;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;
using Nortavex.Controls.Explorer.DesktopItemViews.Organizer;
using Nortavex.Controls.ResourceDisposition;
using Nortavex.ObjectModel;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Nortavex.Business.ResourceDisposition;
using Nortavex.Business.CustomerServices.ServiceOrders;
using OblaTec.BW2Browser.Skin;
using DateTimeFormat = Microsoft.VisualBasic.DateFormat;
using ReasonType = Nortavex.Controls.ResourceDisposition.TimeReasonType;
using ViewReasonType = Nortavex.Controls.Explorer.DesktopItemViews.Organizer.TimeReasonType;
using PeriodInfo = Nortavex.Controls.ResourceDisposition.TimePeriodInfo;
using ViewPeriodInfo = Nortavex.Controls.Explorer.DesktopItemViews.Organizer.TimePeriodInfo;
using OblaTec.BusinessSuite;
using Task = System.Threading.Tasks.Task;

namespace Nortavex.Business.Common.Explorer.DesktopItemControllers.Organizer
{
    /// <summary>
    /// My Time Records widget on the my desk page.
    /// </summary>
    internal class MyTimeRecordsController : MyDeskBaseController<MyTimeRecordsViewInfo, MyTimeRecordsItemInfo>, IMyTimeRecordsController
    {
        private readonly IMyTimeRecordsDesktopItem desktopItem;
        /// <summary>
        /// Filled only in Init, with a single Today entry.
        /// </summary>
        private IDictionary<DateRangeFilter, string> datePeriodFilterConditions;
        /// <summary>
        /// The done, scheduled and paused styles in GetInfo are each built from this skin.
        /// </summary>
        internal ISkin skin;

        /// <summary>
        /// Business object guid of the item.
        /// </summary>
        protected override string ItemBOGuid => Business.Constants.CustomerServices.Objects.Service.Guid;

        /// <summary>
        /// Business object id of the widget.
        /// </summary>
        protected override long BusinessObjectId => Business.Constants.CustomerServices.Objects.TimeRecords.Id;

        /// <param name="skin">Skin used for the item styles.</param>
        public MyTimeRecordsController(IMyTimeRecordsDesktopItem desktopItem, ISkin skin)
        {
            this.desktopItem = desktopItem;           
            this.skin = skin;
        }

        /// <summary>
        /// Builds the date filter conditions and initializes the base controller.
        /// </summary>
        /// <param name="businessItem">Setup object of the widget.</param>
        /// <returns>Initialized controller object.</returns>
        public override async Task<IDesktopItemController<MyTimeRecordsViewInfo>> Init(BusinessItem businessItem, DesktopItemDataProvider dataProvider)
        {
            // The strict > and < compare against midnight today and midnight tomorrow, so a record
            // starting exactly at midnight today, or ending exactly at midnight tomorrow, falls
            // outside the range. DateTime.Today is read when Init runs, so the range is the day of
            // that call.
            datePeriodFilterConditions = new Dictionary<DateRangeFilter, string>
            {
                {
                    DateRangeFilter.Today,
                    $"Service_DateStart > {businessItem.Portal.DBHelper.GetTimeStamp(DateTime.Today, DateTimeFormat.ShortDate)}" +
                    $"  AND Service_DateEnd < {businessItem.Portal.DBHelper.GetTimeStamp(DateTime.Today.AddDays(1), DateTimeFormat.ShortDate)}"
                }
            };
            return await base.Init(businessItem, dataProvider);
        }

        /// <summary>
        ///  Get Data and information about the desktop item appearance.
        /// </summary>        
        protected override DesktopItemInfo GetDesktopItem(NavigationItemInfo navigationItem)
        {
            // The view gets its callbacks, styles and period loader before it is wrapped with the
            // translated caption.
            desktopItem.Init(GetInfo());
            return new DesktopItemInfo(desktopItem, navigationItem)
            {
                Text = BusinessItem.Portal.Translation.GetTranslationText("Widgets.MyDesk.TimeRecordsCaption"),
                ItemGuid = ItemBOGuid
            };
        }

        /// <summary>
        /// Widget item information.
        /// </summary>
        private MyTimeRecordsViewInfo GetInfo()
        {
            // startDate, endDate, workTime and resources are captured by the GetTimePeriodsFunc
            // closure, so every call of that callback covers the day on which GetInfo ran and
            // reuses the same resource list.
            var startDate = DateTime.Today;
            var endDate = DateTime.Today.AddDays(1);
            var workTime = EmployeeDispositionFactory.WorkTimeInstance;
            // A one-element list holding only the current user, which is why the closure reads
            // resources[0].
            var resources = new List<ResourceInfo> { new ResourceInfo { Id = BusinessItem.Portal.User.ID } };
            return new MyTimeRecordsViewInfo
            {
                BusinessItem = BusinessItem,
                GetItemsFunc = GetItems,
                FilterCaptions = GetDefaultFilters(),
                OpenItemAction = OpenItem,
                ItemActions = new Dictionary<CaptionInfo, Func<IInteractive, MyTimeRecordsItemInfo, Task>>
                {
                    { new CaptionInfo(){Text = BusinessItem.Portal.Translation.GetTranslationText("RemindIn15Minutes"),
                        Image = BusinessItem.Portal.Images.GetImage("AdmReminder", new System.Drawing.Size(16, 16), OblaTec.BW2Browser.ImageCache.MatchingRule.Exact)},
                                RemindItem },
                    { new CaptionInfo(){Text = BusinessItem.Portal.Translation.GetTranslationText("MarkAsComplete"),
                        Image = BusinessItem.Portal.Images.GetImage("WidgetStatusCompleted", new System.Drawing.Size(16, 16), OblaTec.BW2Browser.ImageCache.MatchingRule.Exact)},
                                FinishItem }
                },
                CreateCallAction = CreateItem,
                CreateCallCaption = new CaptionInfo
                {
                    Text = string.Empty,
                    Image = BusinessItem.Portal.Images.GetImage("WidgetAddItem", new System.Drawing.Size(16, 16), OblaTec.BW2Browser.ImageCache.MatchingRule.Exact)
                },
                FilterIcon = BusinessItem.Portal.Images.GetImage("WidgetFilter", new System.Drawing.Size(16, 16), OblaTec.BW2Browser.ImageCache.MatchingRule.Exact),
                DoneStyle = new StyleInfo(skin),
                ScheduledStyle = new StyleInfo(skin),
                PausedStyle = new StyleInfo(skin),
                GetTimePeriodsFunc = async () =>
                {
                    // LoadTimeReasons sets TimePeriodProvider on each resource, and the next line
                    // reads it, so this await must come first.
                    await LoadTimeReasons(resources, workTime, startDate, endDate);
                    var dic = resources[0].TimePeriodProvider.GetTimeReasons(startDate, endDate);
                    return MapTimePeriodDic(dic);
                }
            };
        }

        /// <summary>
        /// Converts between the ResourceDisposition and view types of the same names. Each reason
        /// key is cast to the view enum by its numeric value, so the two enums must use matching
        /// values, and each period copies only Start and Duration into a new list.
        /// </summary>
        private IDictionary<ViewReasonType, ICollection<ViewPeriodInfo>> MapTimePeriodDic(IDictionary<ReasonType, ICollection<PeriodInfo>> dic)
        {
            var newMap = new Dictionary<ViewReasonType, ICollection<ViewPeriodInfo>>();
            foreach (var keyValuePair in dic)
            {
                // Distinct source keys keep distinct values after the cast, so Add meets no
                // duplicate key here.
                newMap.Add((ViewReasonType)keyValuePair.Key, keyValuePair.Value.Select(x => new ViewPeriodInfo
                {
                    Duration = x.Duration,
                    Start = x.Start
                }).ToList());
            }

            return newMap;
        }

        /// <summary>
        /// Runs synchronously and returns an already completed task, so awaiting it adds no
        /// asynchronous step.
        /// </summary>
        private Task LoadTimeReasons(IEnumerable<ResourceInfo> resources, IEmployeeWorkTime workTime, DateTime startDate, DateTime endDate)
        {
            // fill dict
            var resourceIds = resources.Select(i => i.Id).ToList();
            // Calendars for all resource ids are fetched in one call and keyed by Id, and
            // ToDictionary throws if two calendars share an Id.
            var calendarDict = workTime.GetEmployeeCalendars(resourceIds, startDate, endDate).ToDictionary(k => k.Id);
            foreach (var resource in resources)
            {
                // When no calendar exists for a resource, TryGetValue leaves data null and the
                // provider is built with null.
                calendarDict.TryGetValue(resource.Id, out IEmployeeCalendarInfo data);
                resource.TimePeriodProvider = new ResourceTimePeriodProvider(data);
            }

            return Task.CompletedTask;
        }

        /// <summary>
        /// Get items of the widget.
        /// </summary>
        /// <param name="interactive">Interactive object to provide database querying.</param>
        /// <param name="filterKind">Date filter option from the dropdown.</param>
        /// <returns>Item collection to show on the widget.</returns>
        private async Task<ICollection<MyTimeRecordsItemInfo>> GetItems(IInteractive interactive, DateRangeFilter filterKind)
        {
            // The user id and service object id keep only the current user's own service records,
            // and the Today condition from Init bounds the dates. The query has no ORDER BY, so
            // rows arrive in whatever order the database returns them.
            string itemSql = $@"SELECT terpServices.Service_ID, terpServices.Service_Remarks, terpServices.Service_DateStart, terpServices.Service_DateEnd, terpProjects.Project_Name, Service_Product_ID
                        FROM terpServices
                        LEFT JOIN terpProjects ON Project_ID=Service_Project_ID                        
                        where Service_Personnel_Id = {BusinessItem.Portal.User.ID}
                        AND {datePeriodFilterConditions[DateRangeFilter.Today]}
                        AND Service_BOID = {Business.Constants.CustomerServices.Objects.Service.Id}
                        ";

            // ReplaceSQL runs on the full text before the query, and each result row is mapped
            // into one widget item below.
            var rows = (await BusinessItem.Portal.GetTableAsync(BusinessItem.ReplaceSQL(itemSql))).GetTableRows();
            return rows.Select(row =>
            {
                var item = new MyTimeRecordsItemInfo
                {
                    ItemId = new ItemUniqueId(Convert.ToInt64(row["Service_ID"]), Business.Constants.CustomerServices.Objects.Service.Id),
                    DateStart = Convert.ToDateTime(row["Service_DateStart"]),
                    DateEnd = Convert.ToDateTime(row["Service_DateEnd"])
                };

                // Subject shows the span in 24-hour form with a leading space; for example, a
                // record from 8:00 to 9:30 gives " 08:00 - 09:30".
                item.Subject = $" {item.DateStart.ToString("HH:mm")} - {item.DateEnd.ToString("HH:mm")}";
                // Product text comes from the portal cache by Service_Product_ID rather than from
                // a join in the query.
                var itemText = BusinessItem.Portal.Cache.GetItemTextMedium(Convert.ToInt64(row["Service_Product_ID"]));
                // Description takes the form "(project, product) ", then a new line, then a space
                // and the remarks. The spaces around Environment.NewLine stay in the text.
                item.Description = $"({row["Project_Name"].ToString()}, {itemText}) {Environment.NewLine} {row["Service_Remarks"].ToString()}";
                return item;

            }).ToList();
        }
    }
}
