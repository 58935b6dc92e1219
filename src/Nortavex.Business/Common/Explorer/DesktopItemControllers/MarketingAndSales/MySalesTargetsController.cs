/*
 * Backs a desktop widget that compares the signed-in user's sales targets with the actual invoiced
 * sales for one company and one period, and shows the share reached as a percentage. Init works
 * out the period date ranges from today's date and stores two sets of SQL conditions keyed by
 * period: one tests sales document dates, the other tests target date ranges. It also loads the
 * companies the user may choose and then hands over to the base Init. GetDesktopItem builds the
 * view info, whose callbacks lead back into this controller. When the view asks for data, GetItems
 * uses the stored conditions to build two queries, runs them together and returns one summary
 * item, so it relies on Init having filled the fields first.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Linq;
using System.Collections;
using Nortavex.Controls;
using Nortavex.Controls.Explorer.DesktopItemViews;
using Nortavex.Controls.Explorer;
using Nortavex.Utils;
using Nortavex.Controls.Explorer.DesktopItemViews.MarketingAndSales;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions;
using Nortavex.ObjectModel;
using Nortavex.Business;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;

namespace Nortavex.Business.Common.Explorer.DesktopItemControllers.MarketingAndSales
{
    /// <summary>
    /// My sales targets widget controller, where methods to externally set the view data reside.
    /// </summary>
    class MySalesTargetsController : MyDeskBaseController<MySalesTargetsViewInfo, MySalesTargetsItemInfo>, IMySalesTargetsController
    {
        /// <summary>
        /// View that receives the view info built by GetInfo when GetDesktopItem runs.
        /// </summary>
        readonly IMySalesTargetsDesktopItem                                                 desktopItem;
        /// <summary>
        /// Companies the user may pick, loaded in Init from the data provider and passed to the
        /// view as its company filter; unset until Init has run.
        /// </summary>
        IDictionary<int, Controls.CompanySite.EntityInfo>                                            companies;
        /// <summary>
        /// Per-period conditions on SalesDocument_Date for the actual-sales query. They are built
        /// once in Init from the date on that day, and no other shown code replaces them.
        /// </summary>
        IDictionary<SalesTagetDateRangeWidgetFilter, DataQueryFilterItem>                   filterConditionsActualVals;
        /// <summary>
        /// Per-period conditions for the targets query, which keep targets whose date range
        /// overlaps the period, plus the bounds GetItems uses to pick month columns.
        /// </summary>
        IDictionary<SalesTagetDateRangeWidgetFilter, DataQueryFilterItem>                   filterConditionsTargetsVals;
        protected override long                                                             BusinessObjectId    => Constants.Sales.Objects.SalesTargetList.Id;
        protected override string                                                           ItemBOGuid          => Constants.Sales.Objects.SalesTarget.Guid;

        /// <summary>
        /// Key under which the widget settings are both loaded and saved, so a saved settings
        /// object is found again on the next load.
        /// </summary>
        private readonly string WidgetSettingsKey = "MySalesTargets_WidgetUserSetting";

        /// <summary>
        /// Pairs a period's first and last day with the SQL fragment that tests it. GetItems
        /// splices WhereCondition into its queries and uses DateFrom/DateTo to decide which monthly
        /// target columns to add up.
        /// </summary>
        class DataQueryFilterItem
        {
            public DateTime DateFrom { get; set; }
            public DateTime DateTo { get; set; }
            public string WhereCondition { get; set; }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="MySalesTargetsController"/> class.
        /// </summary>
        public MySalesTargetsController(IMySalesTargetsDesktopItem desktopItem)
        {
            this.desktopItem = desktopItem;
        }

        /// <summary>
        /// Fills both condition dictionaries and the company map before awaiting the base Init, so
        /// every period key that GetTargetPeriodFilters offers already has its conditions when the
        /// view first calls GetItems.
        /// </summary>
        public async override Task<IDesktopItemController<MySalesTargetsViewInfo>> Init(BusinessItem businessItem, DesktopItemDataProvider dataProvider)
        {
            //init filters
            DateTime today = DateTime.Today;
            DateTime dateFirstMonthDay = new DateTime(today.Year, today.Month, 1);
            // Going to the first of the next month and stepping back one day gives the true month
            // end for any month length. For a day in February this yields the 28th or 29th, and
            // for April the 30th.
            DateTime dateLastMonthDay = dateFirstMonthDay.AddMonths(1).AddDays(-1);
            DateTime dateFirstNextMonthDay = dateFirstMonthDay.AddMonths(1);
            DateTime dateLastNextMonthDay = dateFirstNextMonthDay.AddMonths(1).AddDays(-1);
            DateTime dateFirstYearDay = new DateTime(DateTime.Today.Year, 1, 1);
            // Year-to-date ends on the last day of the current month rather than today. In
            // mid-March, for example, the range runs from 1 January to 31 March.
            DateTime dateNow = dateLastMonthDay;
            DateTime dateYTD = dateFirstYearDay;
            DateTime dateLastYearDay = new DateTime(DateTime.Today.Year, 12, 31);

            // BETWEEN is inclusive at both ends, and casting the document date to DATE drops its
            // time of day, so a document posted late on the last day still falls inside the range.
            filterConditionsActualVals = new Dictionary<SalesTagetDateRangeWidgetFilter, DataQueryFilterItem>()
            {
                { SalesTagetDateRangeWidgetFilter.ThisMonth, new DataQueryFilterItem() { 
                    DateFrom = dateFirstMonthDay, 
                    DateTo = dateLastMonthDay, 
                    WhereCondition = @"CAST(SalesDocument_Date AS DATE) BETWEEN " + businessItem.Portal.DBHelper.GetTimeStamp(dateFirstMonthDay, Microsoft.VisualBasic.DateFormat.ShortDate) + @" AND " + businessItem.Portal.DBHelper.GetTimeStamp(dateLastMonthDay, Microsoft.VisualBasic.DateFormat.ShortDate)
                }},
                { 
                    SalesTagetDateRangeWidgetFilter.NextMonth, new DataQueryFilterItem() 
                    { 
                    DateFrom = dateFirstNextMonthDay,
                    DateTo = dateLastNextMonthDay, 
                    WhereCondition = @"CAST(SalesDocument_Date AS DATE) BETWEEN " + businessItem.Portal.DBHelper.GetTimeStamp(dateFirstNextMonthDay, Microsoft.VisualBasic.DateFormat.ShortDate) + @" AND " + businessItem.Portal.DBHelper.GetTimeStamp(dateLastNextMonthDay, Microsoft.VisualBasic.DateFormat.ShortDate)} 
                },
                { 
                    SalesTagetDateRangeWidgetFilter.YearToDate, new DataQueryFilterItem()
                    { 
                    DateFrom = dateYTD,
                    DateTo = dateNow,
                    WhereCondition = @"CAST(SalesDocument_Date AS DATE) BETWEEN " + businessItem.Portal.DBHelper.GetTimeStamp(dateYTD, Microsoft.VisualBasic.DateFormat.ShortDate) + @" AND " + businessItem.Portal.DBHelper.GetTimeStamp(dateNow, Microsoft.VisualBasic.DateFormat.ShortDate)
                    } 
                }, 
                { 
                    SalesTagetDateRangeWidgetFilter.Year, new DataQueryFilterItem() 
                    { 
                    DateFrom = dateFirstYearDay,
                    DateTo = dateLastYearDay,
                    WhereCondition = @"CAST(SalesDocument_Date AS DATE) BETWEEN " + businessItem.Portal.DBHelper.GetTimeStamp(dateFirstYearDay, Microsoft.VisualBasic.DateFormat.ShortDate) + @"  AND " + businessItem.Portal.DBHelper.GetTimeStamp(dateLastYearDay, Microsoft.VisualBasic.DateFormat.ShortDate) + @" " } 
                }
            };

            // A target matches when its range overlaps the period in one of three ways: it lies
            // fully inside, it starts before the period and reaches its first day, or it starts by
            // the period's last day and runs past it. For a March period, a target from 1 February
            // to 10 March meets the second case and one from 20 March to 30 April meets the third.
            // START_DT and END_DT are text placeholders swapped for timestamp literals below.
            string repTargetCondition = @"(CAST(slsTarget.SalesTarget_DateFrom AS DATE) >= START_DT and CAST(slsTarget.SalesTarget_DateTo AS DATE) <= END_DT
                                or CAST(slsTarget.SalesTarget_DateFrom AS DATE) < START_DT and CAST(slsTarget.SalesTarget_DateTo AS DATE) >= START_DT
                                or CAST(slsTarget.SalesTarget_DateFrom AS DATE) <= END_DT and CAST(slsTarget.SalesTarget_DateTo AS DATE) > END_DT
                                )";

            // The same four periods as the actual conditions. Here each key gets the overlap
            // condition with its own bounds in place of the placeholders.
            filterConditionsTargetsVals = new Dictionary<SalesTagetDateRangeWidgetFilter, DataQueryFilterItem>()
            {
                { SalesTagetDateRangeWidgetFilter.ThisMonth, new DataQueryFilterItem() { 
                    DateFrom = dateFirstMonthDay, 
                    DateTo = dateLastMonthDay, 
                    WhereCondition = repTargetCondition.Replace("START_DT", businessItem.Portal.DBHelper.GetTimeStamp(dateFirstMonthDay, Microsoft.VisualBasic.DateFormat.ShortDate)).Replace("END_DT", businessItem.Portal.DBHelper.GetTimeStamp(dateLastMonthDay, Microsoft.VisualBasic.DateFormat.ShortDate))
                }},
                { SalesTagetDateRangeWidgetFilter.NextMonth, new DataQueryFilterItem() { 
                    DateFrom = dateFirstNextMonthDay, 
                    DateTo = dateLastNextMonthDay, 
                    WhereCondition = repTargetCondition.Replace("START_DT", businessItem.Portal.DBHelper.GetTimeStamp(dateFirstNextMonthDay, Microsoft.VisualBasic.DateFormat.ShortDate)).Replace("END_DT", businessItem.Portal.DBHelper.GetTimeStamp(dateLastNextMonthDay, Microsoft.VisualBasic.DateFormat.ShortDate))
                }},
                { SalesTagetDateRangeWidgetFilter.YearToDate, new DataQueryFilterItem() { 
                    DateFrom = dateFirstYearDay, 
                    DateTo = dateNow, 
                    WhereCondition = repTargetCondition.Replace("START_DT", businessItem.Portal.DBHelper.GetTimeStamp(dateFirstYearDay, Microsoft.VisualBasic.DateFormat.ShortDate)).Replace("END_DT", businessItem.Portal.DBHelper.GetTimeStamp(dateNow, Microsoft.VisualBasic.DateFormat.ShortDate))
                }},
                { SalesTagetDateRangeWidgetFilter.Year, new DataQueryFilterItem() { 
                    DateFrom = dateFirstYearDay, 
                    DateTo = dateLastYearDay, 
                    WhereCondition = repTargetCondition.Replace("START_DT", businessItem.Portal.DBHelper.GetTimeStamp(dateFirstYearDay, Microsoft.VisualBasic.DateFormat.ShortDate)).Replace("END_DT", businessItem.Portal.DBHelper.GetTimeStamp(dateLastYearDay, Microsoft.VisualBasic.DateFormat.ShortDate))
                }}
            };

            // Company choices come from the data provider's sales-role list and are kept in the
            // field that GetInfo passes to the view.
            var filteredCompanies = await dataProvider.GetAvailableCompaniesForSalesRole();
            companies = filteredCompanies;

            return await base.Init(businessItem, dataProvider);
        }

        /// <summary>
        /// Initialises the view with a freshly built view info, then wraps it with a translated
        /// caption and the sales target item GUID.
        /// </summary>
        protected override DesktopItemInfo GetDesktopItem(NavigationItemInfo navigationItem)
        {
            desktopItem.Init(GetInfo());

            DesktopItemInfo desktopItemInfo =
            new DesktopItemInfo(desktopItem, navigationItem)
            {
                Text        = BusinessItem.Portal.Translation.GetTranslationText("Widgets.Sales.MySalesTargetsCaption"),
                ItemGuid    = ItemBOGuid
            };
            return desktopItemInfo;
        }

        /// <summary>
        /// Builds the view model. The data, open, create and settings callbacks all point back into
        /// this controller, and the column callbacks turn a MySalesTargetsItemInfo into display
        /// text.
        /// </summary>
        private MySalesTargetsViewInfo GetInfo()
        {
            //setup the widget
            var viewInfo = new MySalesTargetsViewInfo
            {
                BusinessItem        = BusinessItem,
                GetItemsFunc        = GetItems,
                CompanyFilter       = companies,
                PeriodFilter        = GetTargetPeriodFilters(),
                OpenItemAction      = OpenItem,
                ItemActions         = new Dictionary<CaptionInfo, Func<IInteractive, MySalesTargetsItemInfo, Task>>(),
                CreateQuoteAction   = CreateItem,
            };

            // The create button's caption has an empty text, so only the add icon is shown.
            viewInfo.CreateQuoteCaption =
                new CaptionInfo
                {
                    Text = string.Empty,
                    Image = BusinessItem.Portal.Images.GetImage("WidgetAddItem", new System.Drawing.Size(16, 16), ImageCache.MatchingRule.BestMatch)
                };

            viewInfo.TargetsLabelColDataFunc = c =>
            {
                return BusinessItem.Portal.Translation.GetTranslationText("Widgets.Sales.TargetsLbl");
            };
            // The "N" format uses the current culture's group and decimal separators, and the
            // company currency code goes in front. In an English culture, 1234.5 in a company
            // using EUR shows as "EUR 1,234.50".
            viewInfo.TargetsValueColDataFunc = c =>
            {
                var item = c as MySalesTargetsItemInfo;
                string value = item.TargetsValue.ToString("N", System.Globalization.CultureInfo.CurrentCulture);

                return string.Format(item.CompanyCurrency + " " + value, Array.Empty<object>());
            };
            viewInfo.ActualLabelColDataFunc = c =>
            {
                return BusinessItem.Portal.Translation.GetTranslationText("Widgets.Sales.ActualLbl");
            };
            // Same layout as the targets value, applied to the actual sales amount.
            viewInfo.ActualValueColDataFunc = c =>
            {
                var item = c as MySalesTargetsItemInfo;

                string value = item.ActualValue.ToString("N", System.Globalization.CultureInfo.CurrentCulture);

                return string.Format(item.CompanyCurrency + " " + value, Array.Empty<object>());
            };
            viewInfo.PercentLabelColDataFunc = c =>
            {
                return BusinessItem.Portal.Translation.GetTranslationText("Widgets.Sales.PercentagesLbl");
            };
            // The percentage is already rounded to two places by GetItems. Here it is only
            // formatted in the current culture and given a percent sign.
            viewInfo.PercentValueColDataFunc = c =>
            {
                var item = c as MySalesTargetsItemInfo;

                return string.Format(item.PersentagesValue.ToString("G", System.Globalization.CultureInfo.CurrentCulture) + "%", Array.Empty<object>());
            };

            viewInfo.FilterIcon = BusinessItem.Portal.Images.GetImage("WidgetFilter", new System.Drawing.Size(16, 16), ImageCache.MatchingRule.BestMatch);

            // Large bold caption font in the application's current font family, sized at 24
            // points.
            viewInfo.ColCaptionFont = new System.Drawing.Font(BusinessItem.Application.CurrentStyle.FontName, 24f, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point);
            viewInfo.ValueColumnsPaddings = new System.Windows.Forms.Padding(0, 0, 0, 10);

            //setup the widget settings

            viewInfo.GetWidgetSettingsFunc = () =>
            {
                // Loads the stored settings each time the view asks, under WidgetSettingsKey.
                var settings = GetWidgetSettings<MySalesTargetsSettingsInfo>(WidgetSettingsKey);

                return settings;
            };


            // Saves under the same key that the load callback reads, so the two stay paired.
            viewInfo.SaveWidgetSettingsAction = (MySalesTargetsSettingsInfo settObj) =>
            {
                SaveWidgetSettings(settObj, WidgetSettingsKey);
            };

            return viewInfo;
        }

        //return the filter choices for the selction
        private Dictionary<SalesTagetDateRangeWidgetFilter, CaptionInfo> GetTargetPeriodFilters()
        {
            return new Dictionary<SalesTagetDateRangeWidgetFilter, CaptionInfo>()
            {
                { SalesTagetDateRangeWidgetFilter.ThisMonth,        new CaptionInfo() { Image = BusinessItem.Portal.Images.GetImage("ClbAppointmentsDay", new System.Drawing.Size(16, 16), ImageCache.MatchingRule.BestMatch), Text = BusinessItem.Portal.Translation.GetTranslationText("SalesTagetDateRangeWidgetFilter.ThisMonth") } },
                { SalesTagetDateRangeWidgetFilter.NextMonth,        new CaptionInfo() { Image = BusinessItem.Portal.Images.GetImage("ClbAppointmentsWeek", new System.Drawing.Size(16, 16), ImageCache.MatchingRule.BestMatch), Text = BusinessItem.Portal.Translation.GetTranslationText("SalesTagetDateRangeWidgetFilter.NextMonth") } },
                { SalesTagetDateRangeWidgetFilter.YearToDate,       new CaptionInfo() { Image = BusinessItem.Portal.Images.GetImage("ClbAppointmentNextWeek", new System.Drawing.Size(16, 16), ImageCache.MatchingRule.BestMatch), Text = BusinessItem.Portal.Translation.GetTranslationText("YearToDate") } },
                { SalesTagetDateRangeWidgetFilter.Year,             new CaptionInfo() { Image = BusinessItem.Portal.Images.GetImage("ClbAppointmentsAll", new System.Drawing.Size(16, 16), ImageCache.MatchingRule.BestMatch), Text = BusinessItem.Portal.Translation.GetTranslationText("Year") } }
            };
        }

        //sales targets data provider
        private async Task<ICollection<MySalesTargetsItemInfo>> GetItems(IInteractive interactive, int companyID, SalesTagetDateRangeWidgetFilter salesTagetDateRangeFilterKind)
        {
            // Maps result-set names to SQL text. The same names are used later to pick each table
            // out of the combined result.
            var args = new Dictionary<string, string>();

            // sql Actual
            string sqlActualValsSql = $@"
                            SELECT  SUM(
                                    CASE
                                    WHEN SalesDocument_Boid = { Constants.Sales.Objects.Invoice.Id } THEN
                                    SalesDocumentItem_AmountCC
                                    ELSE -SalesDocumentItem_AmountCC
                                    END ) AS ActualValue
		
                                FROM terpSalesDocumentsItems
                                INNER JOIN terpSalesDocuments
                                    ON SalesDocument_ID = SalesDocumentItem_SalesDocument_ID
                                WHERE
	                            SalesDocument_BOID IN ({ Constants.Sales.Objects.Invoice.Id }, { Constants.Sales.Objects.CreditNote.Id })
                                        AND SalesDocument_Edit_Status_Dimension_ID NOT IN ({ Constants.Sales.Dimensions.EditStatusDeleted.Id }, { Constants.Sales.Dimensions.EditStatusInProcess.Id }, { Constants.Sales.Dimensions.EditStatusChecking.Id })
                                        AND SalesDocument_Company_ID = { companyID }
                                        AND ({ filterConditionsActualVals[salesTagetDateRangeFilterKind].WhereCondition })
			                            AND EXISTS (SELECT 1 FROM terpSalesTargetsItemsPersonnels
		                            INNER JOIN terpSalesTargetsItems ON SalesTargetItemPersonnel_SalesTargetItem_ID = SalesTargetItem_ID
		                            INNER JOIN terpSalesTargetsItemsProducts ON SalesTargetItemProduct_SalesTargetItem_ID = SalesTargetItem_ID
		                            INNER JOIN terpSalesTargets ON SalesTarget_Id = SalesTargetItem_SalesTarget_ID
		                            WHERE SalesTargetItemPersonnel_Personnel_ID = SalesDocumentItem_Personnel_ID
		                            AND SalesTargetItemProduct_ProductVariant_ID = SalesDocumentItem_ProductVariant_ID
			                            AND SalesTarget_Company_ID = { companyID })
                                        AND SalesDocumentItem_Personnel_ID = { BusinessItem.Portal.User.ID }";

            // The SQL text goes through BusinessItem.ReplaceSQL before it is queued.
            args.Add("sqlActualVals", BusinessItem.ReplaceSQL(sqlActualValsSql));



            // query to return all personnel targets
            string sqlTargetsVals = $@"SELECT terpSalesTargetsItemsPersonnels.* 
                            FROM terpSalesTargetsItemsPersonnels
                            INNER JOIN terpSalesTargetsItems ON SalesTargetItemPersonnel_SalesTargetItem_ID = SalesTargetItem_ID
                            inner join terpSalesTargets slsTarget on slsTarget.SalesTarget_ID = SalesTargetItem_SalesTarget_ID
                            where
                            SalesTargetItemPersonnel_Personnel_ID = {BusinessItem.Portal.User.ID}
                            and slsTarget.SalesTarget_Company_ID = {companyID}
                            and {filterConditionsTargetsVals[salesTagetDateRangeFilterKind].WhereCondition}";
            args.Add("sqlTargetsVals", BusinessItem.ReplaceSQL(sqlTargetsVals));

            // Both queries go out in one call, and the result is indexed by the names added to
            // args.
            var resulSets = await BusinessItem.Portal.GetTablesAsync(args);

            var tableActualValues = resulSets["sqlActualVals"];
            // Target rows are put into a list so the loop below can index them.
            var tableTargetValues = resulSets["sqlTargetsVals"].GetTableRows().ToList();

            decimal sum = 0; // == decimal.Zero

            // sum the avilable targets for the specified period
            for (int i = 0; i < tableTargetValues.Count; i++)
            {
                // For every target row, each MonthShort member adds its matching monthly amount
                // column, but only when MonthHelper.IsMonthInPeriod accepts the enum's numeric
                // value for the period bounds. The column name is built from the enum member's
                // name, so that name must match the column suffix.
                foreach (MonthShort monthName in (MonthShort[])Enum.GetValues(typeof(MonthShort)))
                {
                    var monthHumanName = Enum.GetName(typeof(MonthShort), monthName);

                    if (MonthHelper.IsMonthInPeriod((int)monthName, filterConditionsTargetsVals[salesTagetDateRangeFilterKind].DateFrom, filterConditionsTargetsVals[salesTagetDateRangeFilterKind].DateTo))
                    {
                        sum += Convert.ToDecimal(tableTargetValues[i]["SalesTargetItemPersonnel_Amount" + monthHumanName + "CC"]);
                    }
                }
            }

            // make the list
            var demoListTargets = new List<MySalesTargetsItemInfo>
            {
                new MySalesTargetsItemInfo
                {
                    // Exactly one summary item is always returned. With no matching target rows
                    // the sum stays 0, which makes both TargetsValue and the percentage 0.
                    ItemId                  = new ItemUniqueId(Constants.Sales.Objects.SalesTarget.Guid),
                    TargetsValue            = sum,
                    ActualValue             = tableActualValues.GetValueAsDecimal(0, "ActualValue"),
                    CompanyCurrency         = CurrencyCalculatorFactory.Instance.GetCompanyCurrency(companyID).Code,
                    PersentagesValue        = (sum == 0 ? 0 : Math.Round((tableActualValues.GetValueAsDecimal(0, "ActualValue") / sum) * 100, 2))
                }
            };

            return demoListTargets;
        }
    }
}
