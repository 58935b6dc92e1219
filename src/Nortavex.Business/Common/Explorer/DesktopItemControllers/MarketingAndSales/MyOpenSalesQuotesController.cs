/*
 * Builds a desktop widget that totals one company's released sales quotes that have no summary
 * dimension, filtered by a date range. Init loads the companies the user may pick and builds one
 * SQL condition for each date-range choice before the base initialization runs. GetDesktopItem
 * then gives the view a configuration object whose callbacks point back into this controller. When
 * the view asks for data, GetItems looks up the stored condition for the chosen range, runs an
 * aggregate query and turns each result row into an item carrying a sum and a currency code.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants;
using Nortavex.Controls.CompanySite;
using Nortavex.Controls.Explorer;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;
using Nortavex.Controls.Explorer.DesktopItemViews.MarketingAndSales;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Common.Explorer.DesktopItemControllers.MarketingAndSales
{
    internal class MyOpenSalesQuotesController : MyDeskBaseController<MyOpenSalesQuotesViewInfo, MyOpenSalesQuotesItemInfo>, IMyOpenSalesQuotesController
    {
        /// <summary>
        /// Fixed identifier assigned to the DesktopItemInfo built in GetDesktopItem.
        /// </summary>
        private const string CustomItemGuid = "2822fb22-245c-4a8a-bf56-d87bfe5c9444";
        private readonly IMyOpenSalesQuotesDesktopItem desktopItem;
        /// <summary>
        /// Companies keyed by ID, used as the view's company filter. This stays null until Init has
        /// run.
        /// </summary>
        private IDictionary<int, EntityInfo> companies;
        /// <summary>
        /// Maps each date-range choice to a SQL boolean fragment that GetItems splices into the
        /// query's WHERE clause.
        /// </summary>
        private IDictionary<OpenSalesQuotesDateRangeFilter, string> filterConditions;

        protected override long BusinessObjectId => Constants.Sales.Objects.QuoteList.Id;

        protected override string ItemBOGuid => Constants.Sales.Objects.Quote.Guid;

        public MyOpenSalesQuotesController(IMyOpenSalesQuotesDesktopItem desktopItem)
        {
            this.desktopItem = desktopItem;
        }


        public override async Task<IDesktopItemController<MyOpenSalesQuotesViewInfo>> Init(BusinessItem businessItem, DesktopItemDataProvider dataProvider)
        {
            companies = await dataProvider.GetAvailableCompaniesForSalesRole();

            DateTime startDate, endDate;
            // Sunday is 0, so subtracting DayOfWeek gives the Sunday on or before today. On a
            // Wednesday it goes back 3 days, and on a Sunday it gives today itself.
            startDate = DateTime.Today.AddDays(0 - (int)DateTime.Today.DayOfWeek);
            // End is the following Sunday, and BETWEEN includes both ends, so NextWeek starts the
            // day after it and a quote dated on that Sunday falls in ThisWeek only.
            endDate = startDate.AddDays(7);

            // All is a condition that is always true. NextWeek spans startDate+8 (a Monday) to
            // startDate+14 (a Sunday), and LaterNextWeek is strictly after that Sunday. All dates
            // are fixed when Init runs and are not recomputed per query.
            filterConditions = new Dictionary<OpenSalesQuotesDateRangeFilter, string>()
            {
                {OpenSalesQuotesDateRangeFilter.All, "1 = 1" },
                {OpenSalesQuotesDateRangeFilter.Today,"CAST(SalesDocument_Date AS DATE) = " + businessItem.Portal.DBHelper.GetTimeStamp(DateTime.Today) },
                {OpenSalesQuotesDateRangeFilter.ThisWeek,"CAST(SalesDocument_Date AS DATE) BETWEEN " + businessItem.Portal.DBHelper.GetTimeStamp(startDate)+" AND "+ businessItem.Portal.DBHelper.GetTimeStamp(endDate) },
                {OpenSalesQuotesDateRangeFilter.NextWeek,"CAST(SalesDocument_Date AS DATE) BETWEEN " + businessItem.Portal.DBHelper.GetTimeStamp(startDate.AddDays(8))+" AND "+ businessItem.Portal.DBHelper.GetTimeStamp(endDate.AddDays(7)) },
                {OpenSalesQuotesDateRangeFilter.LaterNextWeek,"CAST(SalesDocument_Date AS DATE) > " + businessItem.Portal.DBHelper.GetTimeStamp(endDate.AddDays(7)) },
            };
            // Runs only after companies and filterConditions are set, so callbacks the view makes
            // later find both filled.
            return await base.Init(businessItem, dataProvider);
        }
        protected override DesktopItemInfo GetDesktopItem(NavigationItemInfo navigationItem)
        {
            // The view is initialized with a freshly built configuration before it is wrapped in
            // the returned DesktopItemInfo.
            desktopItem.Init(GetInfo());

            return new DesktopItemInfo(desktopItem, navigationItem)
            {
                Text = BusinessItem.Portal.Translation.GetTranslationText("Widgets.Sales.MyOpenSalesQuotesCaption"),
                ItemGuid = CustomItemGuid
            };
        }
        private MyOpenSalesQuotesViewInfo GetInfo()
        {
            // Every callback here is bound to this instance. ItemActions is empty, so items offer
            // no extra actions, and the create button shows only an icon.
            var viewInfo = new MyOpenSalesQuotesViewInfo
            {
                BusinessItem = BusinessItem,
                GetItemsFunc = GetItems,
                CompanyFilter = companies,
                PeriodFilter = GetFilters(),
                OpenItemAction = OpenItem,
                ItemActions = new Dictionary<CaptionInfo, Func<IInteractive, MyOpenSalesQuotesItemInfo, Task>>(),
                CreateQuoteAction = CreateItem,
                CreateQuoteCaption = new CaptionInfo { Text = string.Empty, Image = BusinessItem.Portal.Images.GetImage("WidgetAddItem",new Size(16, 16)) },
                SummLabelColDataFunc = x => BusinessItem.Portal.Translation.GetTranslationText("Widgets.Sales.MyOpenSalesSummLbl"),
                SummValueColDataFunc = x => { var item = x as MyOpenSalesQuotesItemInfo; string amount = item.SummValue.ToString("N", CultureInfo.CurrentCulture); return string.Format(item.CompanyCurrency + " " + amount); },
                FilterIcon = BusinessItem.Portal.Images.GetImage("WidgetFilter", new Size(16, 16)),
                ColCaptionFont = new Font(BusinessItem.Application.CurrentStyle.FontName, 24, FontStyle.Bold),
                ValueColumnsPaddings = new Padding(0, 0, 0, 10),
                GetWidgetSettingsFunc = () => GetWidgetSettings<MyOpenSalesQuotesSettingsInfo>(WidgetSettingsKey),
                SaveWidgetSettingsAction = (MyOpenSalesQuotesSettingsInfo settObj) => SaveWidgetSettings(settObj,WidgetSettingsKey)
            };
            return viewInfo;
        }
        /// <summary>
        /// The same key is used by both the settings getter and saver lambdas, so saved settings
        /// are read back under it.
        /// </summary>
        readonly private string WidgetSettingsKey = "MyOpenSalesQuotes_WidgetUserSetting";

        /// <summary>
        /// Covers the same five date-range keys as filterConditions, so each caption the view
        /// offers has a matching SQL condition.
        /// </summary>
        private Dictionary<OpenSalesQuotesDateRangeFilter, CaptionInfo> GetFilters()
        {
            return new Dictionary<OpenSalesQuotesDateRangeFilter, CaptionInfo>
            {
                {
                    OpenSalesQuotesDateRangeFilter.All, new CaptionInfo
                    {
                        Image = BusinessItem.Portal.Images.GetImage("ClbAppointmentsDay", new Size(16, 16)),
                        Text = BusinessItem.Portal.Translation.GetTranslationText("All")
                    }
                },
                {
                    OpenSalesQuotesDateRangeFilter.Today, new CaptionInfo
                    {
                        Image = BusinessItem.Portal.Images.GetImage("ClbAppointmentsDay", new Size(16, 16)),
                        Text = BusinessItem.Portal.Translation.GetTranslationText("Today")
                    }
                },
                {
                    OpenSalesQuotesDateRangeFilter.ThisWeek, new CaptionInfo
                    {
                        Image = BusinessItem.Portal.Images.GetImage("ClbAppointmentsWeek", new Size(16, 16)),
                        Text = BusinessItem.Portal.Translation.GetTranslationText("ThisWeek")
                    }
                },
                {
                    OpenSalesQuotesDateRangeFilter.NextWeek, new CaptionInfo
                    {
                        Image = BusinessItem.Portal.Images.GetImage("ClbAppointmentNextWeek", new Size(16, 16)),
                        Text = BusinessItem.Portal.Translation.GetTranslationText("NextWeek")
                    }
                },
                {
                    OpenSalesQuotesDateRangeFilter.LaterNextWeek, new CaptionInfo
                    {
                        Image = BusinessItem.Portal.Images.GetImage("ClbAppointmentsAll", new Size(16, 16)),
                        Text = BusinessItem.Portal.Translation.GetTranslationText("LaterNextWeek")
                    }
                },
            };
        }
        /// <summary>
        /// Returns the quote total for one company and one date range. It always returns at least
        /// one item.
        /// </summary>
        private async Task<ICollection<MyOpenSalesQuotesItemInfo>> GetItems(IInteractive interactive, int companyID, OpenSalesQuotesDateRangeFilter dateRangeFilter)
        {
            // The placeholders are filled as follows: {0} is the quote business object ID, {1} the
            // company, {2} the date condition, and {3} the released edit status. The CTE picks the
            // matching quotes, and the outer query sums them per company and currency. Because the
            // company is fixed, this yields one row per currency code.
            var dt = @"
                        ; WITH tOffers AS (
                        SELECT SalesDocument_Company_ID, SalesDocument_ID, SalesDocument_Number, SalesDocument_AmountTotalCC as QuotesVolumeValue, cur.Currency_Code
                        FROM terpSalesDocuments
                        join terpCurrencies cur on cur.Currency_ID = SalesDocument_CC_Currency_ID
                        WHERE 
                        SalesDocument_BOID = {0} and 
                        SalesDocument_Company_ID = {1} and
                        ({2}) and
                        SalesDocument_Edit_Status_Dimension_ID = {3} and 
                        SalesDocument_Summary_Dimension_ID is null
                        )

                        SELECT SUM(QuotesVolumeValue) SummValue, Currency_Code as CompanyCurrency
                        FROM tOffers                         
                        Group by SalesDocument_Company_ID, Currency_Code";

            // The indexer throws KeyNotFoundException for a filter value missing from
            // filterConditions. ReplaceSQL is applied to the fully formatted text before the query
            // runs.
            var table = await BusinessItem.Portal.GetTableAsync(BusinessItem.ReplaceSQL(string.Format(dt, Constants.Sales.Objects.Quote.Id, companyID, filterConditions[dateRangeFilter], Constants.Sales.Dimensions.EditStatusReleased.Id)));
            var tableRows = table.GetTableRows();
            if (tableRows.Any())
            {
                return tableRows.Select(row => new MyOpenSalesQuotesItemInfo
                {
                    ItemId = new ItemUniqueId(Constants.Sales.Objects.Quote.Guid),
                    SummValue = Convert.ToDecimal(row["SummValue"].ToString()),
                    CompanyCurrency = row["CompanyCurrency"].ToString()
                }).ToList();
            }
            // When no quote matches, a single zero item with an empty currency is returned so the
            // widget still has a value to show. The view then renders it as a space followed by
            // the formatted zero.
            return new List<MyOpenSalesQuotesItemInfo> { new MyOpenSalesQuotesItemInfo() {
                    ItemId = new ItemUniqueId(Constants.Sales.Objects.Quote.Guid),
                    SummValue = Decimal.Zero,
                    CompanyCurrency = "",
                } };
        }
    }
}
