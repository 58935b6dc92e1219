/*
 * Builds the "my opportunities" desk widget. It lists the projects of the opportunity business
 * object whose execution person is the current portal user, and filters them by an end-date period
 * and optionally by a status dimension. Init first builds one SQL predicate per period filter from
 * today's date and then hands over to the base controller. GetDesktopItem initialises the view
 * with a MyOpportunitiesViewInfo made by GetInfo. That info carries delegates back into GetItems,
 * OpenItem, CreateItem and the widget-settings helpers. GetItems indexes periodFilterConditions,
 * so queries only work after Init has assigned it.
 */
namespace Nortavex.Business.Common.Explorer.DesktopItemControllers.MarketingAndSales
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Drawing;
    using System.Globalization;
    using System.Linq;
    using System.Threading.Tasks;
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.BusinessObjects;
    using JetBrains.Annotations;
    using Microsoft.VisualBasic;
    using Constants = Nortavex.Business.Constants;
    using Nortavex.BW2Client.Extensions;
    using Nortavex.Controls.Explorer;
    using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;
    using Nortavex.Controls.Explorer.DesktopItemViews.MarketingAndSales;
    using Nortavex.DocumentServer;
    using Nortavex.ObjectModel;

    /// <summary>
    ///     The MyOpportunities controller.
    /// </summary>
    /// <seealso cref="MyDeskBaseController{TViewInfo,TItemInfo}" />
    internal class MyOpportunitiesController :
        MyDeskBaseController<MyOpportunitiesViewInfo, MyOpportunitiesItemInfo>,
        IMyOpportunitiesController
    {
        /// <summary>
        ///     The desktop item.
        /// </summary>
        private readonly IMyOpportunitiesDesktopItem desktopItem;

        /// <summary>
        /// Key under which the widget's MyOpportunitiesSettingsInfo is both read and saved, so the
        /// getter and saver in GetInfo always address the same stored settings.
        /// </summary>
        private readonly string WidgetSettingsKey = "MyOpportunities_WidgetUserSetting";

        /// <summary>
        ///     The period filter queries.
        /// </summary>
        private IDictionary<MyOpportunityPeriodFilter, string> periodFilterConditions;

        /// <summary>
        ///     Initializes a new instance of the <see cref="MyOpportunitiesController" /> class.
        /// </summary>
        /// <param name="desktopItem">The desktop item.</param>
        public MyOpportunitiesController([NotNull] IMyOpportunitiesDesktopItem desktopItem)
        {
            // Kept for the controller's lifetime; it is initialised later in GetDesktopItem rather
            // than here.
            this.desktopItem = desktopItem;
        }

        /// <inheritdoc />
        protected override long BusinessObjectId => Constants.Projects.Objects.OpportunitiesOverview.Id;

        /// <inheritdoc />
        protected override string ItemBOGuid => Constants.Projects.Objects.Opportunity.Guid;

        /// <inheritdoc />
        protected override DesktopItemInfo GetDesktopItem(NavigationItemInfo navigationItem)
        {
            // The view is given its info object, with captions, images and data delegates, before
            // it is wrapped, so it has everything it needs once shown.
            desktopItem.Init(GetInfo());

            // Wraps the initialised view together with the navigation entry, using a translated
            // caption and the opportunity item GUID.
            return new DesktopItemInfo(desktopItem, navigationItem)
            {
                Text = BusinessItem.Portal.Translation.GetTranslationText("Widgets.ServiceManagement.MyOpportunitiesCaption"),
                ItemGuid = this.ItemBOGuid
            };
        }

        /// <inheritdoc />
        public override async Task<IDesktopItemController<MyOpportunitiesViewInfo>> Init(
            BusinessItem businessItem,
            DesktopItemDataProvider dataProvider)
        {
            // All period bounds are whole days derived from today. The SQL side compares against
            // CAST(Project_DateEnd AS DATE), so times of day play no part.
            DateTime now = DateTime.Today;
            // DayOfWeek counts Sunday as 0, so this steps back to the Sunday of the current week.
            // On a Wednesday (value 3) it goes back three days; on a Sunday it stays on today.
            DateTime thisWeeksStart = now.AddDays(-(int)DateTime.Today.DayOfWeek);
            // Seven days after that Sunday, which is the following Sunday. It is the inclusive
            // upper bound of the ThisWeek filter.
            DateTime nextWeeksEnd = thisWeeksStart.AddDays(7);
            // Fourteen days after the current week's Sunday. It is used as the END_DT of the
            // NextWeek range, whose START_DT is the same Sunday plus 8, the Monday after next
            // Sunday.
            DateTime nextWeeksStart = thisWeeksStart.AddDays(14);
            // Moving one month ahead and then taking day 1 gives the first day of the month after
            // the current one, whatever today's day number is.
            DateTime nextMonthStart = now.AddMonths(1);
            DateTime monthStart = new DateTime(nextMonthStart.Year, nextMonthStart.Month, 1);
            // One month after the first, minus one day, gives the last day of that month, whether
            // it has 28, 29, 30 or 31 days.
            DateTime monthEnd = monthStart.AddMonths(1).AddDays(-1);
            // First day of the month after the NextMonth range. It is the inclusive lower bound of
            // the Later filter.
            DateTime someFutureDate = monthStart.AddMonths(1);

            // Template with START_DT and END_DT placeholders that are swapped by text replacement
            // for the database-formatted dates. The placeholder names must not appear elsewhere in
            // the string.
            string filter = "CAST(Project_DateEnd AS DATE) BETWEEN START_DT and END_DT";
            // One predicate per MyOpportunityPeriodFilter value. These four keys must match the
            // ones offered in FilterPeriodCaptions, because GetItems indexes this dictionary with
            // the caption the view passes back.
            this.periodFilterConditions =
                new Dictionary<MyOpportunityPeriodFilter, string>()
                    {
                        {
                            MyOpportunityPeriodFilter.ThisWeek,
                            "CAST(Project_DateEnd AS DATE) <= END_DT".Replace(
                                "END_DT",
                                businessItem.Portal.DBHelper.GetTimeStamp(
                                    nextWeeksEnd,
                                    DateFormat.ShortDate))
                        },
                        {
                            MyOpportunityPeriodFilter.NextWeek, filter.Replace(
                                                                        "START_DT",
                                                                        businessItem.Portal.DBHelper.GetTimeStamp(
                                                                            thisWeeksStart.AddDays(8),
                                                                            DateFormat.ShortDate))
                                                                    .Replace(
                                                                        "END_DT",
                                                                        businessItem.Portal.DBHelper.GetTimeStamp(
                                                                            nextWeeksStart,
                                                                            DateFormat.ShortDate))
                        },
                        {
                            MyOpportunityPeriodFilter.NextMonth, filter.Replace(
                                                                        "START_DT",
                                                                        businessItem.Portal.DBHelper.GetTimeStamp(
                                                                            monthStart,
                                                                            DateFormat.ShortDate))
                                                                    .Replace(
                                                                        "END_DT",
                                                                        businessItem.Portal.DBHelper.GetTimeStamp(
                                                                            monthEnd,
                                                                            DateFormat.ShortDate))
                        },
                        {
                            MyOpportunityPeriodFilter.Later,
                            " CAST(Project_DateEnd AS DATE) >= START_DT ".Replace(
                                "START_DT",
                                businessItem.Portal.DBHelper.GetTimeStamp(someFutureDate, DateFormat.ShortDate))
                        }
                    };

            // Base initialisation runs only after the period predicates exist, so any load it
            // triggers can already build its query.
            return await base.Init(businessItem, dataProvider);
        }

        /// <summary>
        /// Assembles the view's configuration: translated period and status captions with 16×16
        /// icons, column captions and fonts, and delegates that route the view's data requests and
        /// actions back into this controller.
        /// </summary>
        private MyOpportunitiesViewInfo GetInfo()
        {
            // ThisWeek gets its own day icon, while the other three periods share the week icon.
            // Percent and volume cells cast the row object to MyOpportunitiesItemInfo and format
            // with the current culture, "G" plus a percent sign and "N2" respectively.
            MyOpportunitiesViewInfo info = new MyOpportunitiesViewInfo
            {
                BusinessItem = this.BusinessItem,
                GetItemsFunc =
                    (interactive, periodFilter, statusId) => this.GetItems(interactive, periodFilter, statusId),
                FilterPeriodCaptions =
                    new Dictionary<MyOpportunityPeriodFilter, CaptionInfo>()
                        {
                            {
                                MyOpportunityPeriodFilter.ThisWeek,
                                new CaptionInfo()
                                    {
                                        Image = BusinessItem.Portal.Images.GetImage(
                                            "ClbCalendarDayOne",
                                            new Size(16, 16)),
                                        Text = this.BusinessItem.Portal.Translation.GetTranslationText(
                                            "MyOpportunityStatusFilter.ThisWeek")
                                    }
                            },
                            {
                                MyOpportunityPeriodFilter.NextWeek,
                                new CaptionInfo()
                                    {
                                        Image = BusinessItem.Portal.Images.GetImage(
                                            "ClbCalendarDayWeek",
                                            new Size(16, 16)),
                                        Text = this.BusinessItem.Portal.Translation.GetTranslationText(
                                            "MyOpportunityStatusFilter.NextWeek")
                                    }
                            },
                            {
                                MyOpportunityPeriodFilter.NextMonth,
                                new CaptionInfo()
                                    {
                                        Image = BusinessItem.Portal.Images.GetImage(
                                            "ClbCalendarDayWeek",
                                            new Size(16, 16)),
                                        Text = this.BusinessItem.Portal.Translation.GetTranslationText(
                                            "MyOpportunityStatusFilter.NextMonth")
                                    }
                            },
                            {
                                MyOpportunityPeriodFilter.Later,
                                new CaptionInfo()
                                    {
                                        Image = BusinessItem.Portal.Images.GetImage(
                                            "ClbCalendarDayWeek",
                                            new Size(16, 16)),
                                        Text = this.BusinessItem.Portal.Translation.GetTranslationText(
                                            "MyOpportunityStatusFilter.Later")
                                    }
                            }
                        },
                FilterStatusCaptions = this.GetOpportunitiesStatusFilters(),
                FilterIcon = BusinessItem.Portal.Images.GetImage("WidgetFilter", new Size(16, 16)),
                OpenItemAction = (item, row) => OpenItem(item, row),
                CreateOpportunityAction = (item) => this.CreateItem(item),
                CreateOpportunityCaption = new CaptionInfo()
                                                {
                                                    Text = string.Empty,
                                                    Image = BusinessItem.Portal.Images.GetImage(
                                                        "WidgetAddItem",
                                                        new Size(16, 16))
                                                },
                ColLinkFont = new Font(
                    BusinessItem.Application.CurrentStyle.FontName,
                    BusinessItem.Application.CurrentStyle.FontSize,
                    FontStyle.Underline,
                    GraphicsUnit.Point),
                PercentValueColDataFunc =
                    (obj) => string.Format(
                        (obj as MyOpportunitiesItemInfo).Probability.ToString("G", CultureInfo.CurrentCulture)
                        + "%",
                        Array.Empty<object>()),
                OpportunityAmoutValueColDataFunc =
                    (obj) => string.Format(
                        (obj as MyOpportunitiesItemInfo).OpportunityVolume.ToString("N2", CultureInfo.CurrentCulture)
                        ?? "",
                        Array.Empty<object>()),
                GetWidgetSettingsFunc = () => GetWidgetSettings<MyOpportunitiesSettingsInfo>(WidgetSettingsKey),
                SaveWidgetSettingsAction = (settObj) => SaveWidgetSettings(settObj, WidgetSettingsKey),
                ColumnsCaptions = new MyOpportunitiesColumnCaptions()
                {
                    CustomerName = this.BusinessItem.Portal.Translation.GetTranslationText("Customer_ID"),
                    StartDate = this.BusinessItem.Portal.Translation.GetTranslationText("*StartDate"),
                    EndDate = this.BusinessItem.Portal.Translation.GetTranslationText("*EndDate"),
                    OpportunityName = this.BusinessItem.Portal.Translation.GetTranslationText("*Opportunity"),
                    OpportunityVolume = this.BusinessItem.Portal.Translation.GetTranslationText("MyOpportunityTable.Volume"),
                    Probability = this.BusinessItem.Portal.Translation.GetTranslationText("MyOpportunityTable.Probability"),
                    Status = this.BusinessItem.Portal.Translation.GetTranslationText("*_Status_Dimension_ID"),
                }
            };

            // The returned object holds lambdas over this controller, so its delegates keep
            // working against the current BusinessItem and period predicates.
            return info;
        }

        /// <summary>
        ///     Gets the opportunities status filters.
        /// </summary>
        private IDictionary<long, CaptionInfo> GetOpportunitiesStatusFilters()
        {
            // Keys are status dimension IDs. GetItems treats 0 as "no status filter", so a real
            // dimension ID of 0 could not be selected here.
            var result = new Dictionary<long, CaptionInfo>();
            // Only dimensions reported as active for the opportunity status object become filter
            // choices.
            var dimensionIds =
                BusinessItem.DimensionDataProvider.GetActiveDimensionIds(
                    Constants.Projects.Objects.OpportunityStatus.Id);

            // Each ID becomes one entry, in the order the provider returns them. Dictionary.Add
            // throws if the provider yields the same ID twice.
            foreach (long id in dimensionIds)
            {
                // Icon and text are both looked up in the portal cache by the dimension ID: the
                // picture name gives the image and the medium text gives the label.
                result.Add(
                    id,
                    new CaptionInfo()
                        {
                            Image = this.BusinessItem.Portal.Images.GetImage(
                                this.BusinessItem.Portal.Cache.GetItemTextPictureName(id),
                                new Size(16, 16)),
                            Text = this.BusinessItem.Portal.Cache.GetItemTextMedium(id)
                        });
            }

            // An empty dictionary results when no active status dimensions exist.
            return result;
        }

        /// <summary>
        ///     Gets the items.
        /// </summary>
        /// <param name="interactive">The interactive.</param>
        /// <param name="filterPeriodKind">Kind of the filter period.</param>
        /// <param name="filterStatusKindId">Kind of the filter status id.</param>
        private async Task<ICollection<MyOpportunitiesItemInfo>> GetItems(
            IInteractive interactive,
            MyOpportunityPeriodFilter filterPeriodKind,
            long filterStatusKindId)
        {
            // A status of 0 adds nothing. Any other ID adds an equality test ending in "and", so
            // that it chains into the personnel clause that follows in the WHERE text.
            string condition = filterStatusKindId == 0
                                   ? ""
                                   : $" Project_Status_Dimension_ID = {filterStatusKindId} and";

            // Left joins keep opportunities that have no company, contact or account, leaving
            // those name columns empty. The WHERE clause combines the opportunity BOID, the
            // bracketed period predicate, the optional status test and the current user's ID as
            // execution person. The numeric IDs are interpolated directly into the SQL text.
            string sql = $@"select 
                    Project_DateStart as StartDate,
                    Project_DateEnd as EndDate,
                    Project_Name as OpportunityName,
                    Project_ID as Opportunity_ID,
                    Project_BOID as Opportunity_BOID,
                    Project_BudgetProbability as Probability,
                    acc.Account_LastName as CustomerName,
                    accContr.AccountContact_LastName as ContactName,
                    Project_BudgetSalesCC as OpportunityVolume,
                    Project_Status_Dimension_ID as ProjectStatus
                    from terpProjects
                    left join [terpCompanies] comp on comp.Company_ID = Project_Company_ID
                    left join [terpAccountsContacts] accContr on accContr.AccountContact_ID = Project_AccountContact_ID
                    left join [terpAccounts] acc on acc.Account_ID = Project_Account_ID
                    where 
                    Project_BOID = {Constants.Projects.Objects.Opportunity.Id}
                    and
                    ({this.periodFilterConditions[filterPeriodKind]}) and
                     {condition}
                    Project_Execution_Personnel_ID = {BusinessItem.Portal.User.ID} 
                    ";

            // ReplaceSQL is applied to the finished text before it is run, so any placeholders it
            // handles may appear anywhere in the query, including inside the period predicate.
            var constPortalTable = await this.BusinessItem.Portal.GetTableAsync(
                                       this.BusinessItem.ReplaceSQL(sql));
            // Each row maps to one item, and Opportunity_ID feeds both ItemId, paired with the
            // BOID, and OpportunityID. Volume and probability are converted to Int32, so
            // fractional database values are rounded by Convert.ToInt32, for example 49.5 becomes
            // 50 and 12.4 becomes 12. Status holds the cached medium text of the status dimension,
            // not its ID.
            List<MyOpportunitiesItemInfo> items = constPortalTable.GetTableRows()
                .Select(
                    (row) => new MyOpportunitiesItemInfo()
                        {
                            ItemId = new ItemUniqueId(
                                Convert.ToInt64(row["Opportunity_ID"]),
                                Convert.ToInt64(row["Opportunity_BOID"])),
                            ContactName = row["ContactName"]?.ToString(),
                            CustomerName = row["CustomerName"]?.ToString(),
                            StartDate = Convert.ToDateTime(row["StartDate"]),
                            EndDate = Convert.ToDateTime(row["EndDate"]),
                            OpportunityID = Convert.ToInt64(row["Opportunity_ID"]),
                            OpportunityName = row["OpportunityName"]?.ToString(),
                            OpportunityVolume = Convert.ToInt32(row["OpportunityVolume"]),
                            Probability = Convert.ToInt32(row["Probability"]),
                            Status = BusinessItem.Portal.Cache.GetItemTextMedium(
                                Convert.ToInt64(row["ProjectStatus"]))
                        })
                .ToList();

            // An empty list is returned when no opportunity matches the current filters.
            return items;
        }
    }
}
