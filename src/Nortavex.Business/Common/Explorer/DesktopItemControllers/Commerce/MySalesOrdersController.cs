/*
 * Builds the sales-orders desktop widget. Init first prepares per-period SQL conditions for actual
 * sales and for sales targets. It then loads the companies available to the sales role before
 * awaiting the base Init. GetDesktopItem gives the desktop item a view-info object whose delegates
 * call back into this controller: they fetch rows, format the order, invoiced and percentage
 * columns, and load or save per-user widget settings. GetItems runs one aggregate query per
 * company that totals released orders and the invoice lines traced back to their items, then
 * derives the invoiced share. The company dictionary is filled in Init and only read when the view
 * info is built.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Microsoft.VisualBasic;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business;
using static Nortavex.Business.Constants;
using Nortavex.Controls.Explorer;
using Nortavex.Controls.Explorer.DesktopItemViews;
using Nortavex.Controls.Explorer.DesktopItemViews.Commerce;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Common.Explorer.DesktopItemControllers.Commerce
{
    internal class MySalesOrdersController : MyDeskBaseController<MySalesOrdersViewInfo, MySalesOrdersItemInfo>,
        IMySalesOrdersController
    {
        /// <summary>
        /// Key under which the base settings helpers store and read MySalesOrdersSettingsInfo for
        /// this widget, so loading and saving share one entry.
        /// </summary>
        private readonly string WidgetSettingsKey = "MySalesOrders_WidgetUserSetting";
        private readonly IMySalesOrdersDesktopItem desktopItem;

        /// <summary>
        /// Set in Init and handed as-is to the view as its company filter; null until Init has
        /// awaited the data provider.
        /// </summary>
        private IDictionary<int, Controls.CompanySite.EntityInfo> companies;

        /// <summary>
        /// Conditions on SalesDocument_Date, one entry for each of the four
        /// SalesTagetDateRangeWidgetFilter periods, rebuilt on every Init call.
        /// </summary>
        private IDictionary<SalesTagetDateRangeWidgetFilter, DataQueryFilterItem> filterConditionsActualVals;

        /// <summary>
        /// Conditions on sales target validity ranges, keyed by the same four periods as the actual
        /// conditions.
        /// </summary>
        private IDictionary<SalesTagetDateRangeWidgetFilter, DataQueryFilterItem> filterConditionsTargetsVals;
        protected override long BusinessObjectId => Constants.Sales.Objects.OrderList.Id;
        protected override string ItemBOGuid => Constants.Sales.Objects.Order.Guid;

        public MySalesOrdersController(IMySalesOrdersDesktopItem desktopItem)
        {
            this.desktopItem = desktopItem;
        }

        /// <summary>
        /// Every range below is derived from today's date once per call, as whole inclusive days,
        /// and stays fixed until Init runs again.
        /// </summary>
        public override async Task<IDesktopItemController<MySalesOrdersViewInfo>> Init(BusinessItem businessItem, DesktopItemDataProvider dataProvider)
        {
            var today = DateTime.Today;
            var currentMonthStart = new DateTime(today.Year, today.Month, 1);
            // Adding one month and stepping back one day gives the month's last day whatever its
            // length: day 30 for a 30-day month, day 29 for a leap February.
            var currentMonthEnd = currentMonthStart.AddMonths(1).AddDays(-1);
            var nextMonthStart = currentMonthStart.AddMonths(1);
            var nextMonthEnd = nextMonthStart.AddMonths(1).AddDays(-1);
            // Going back DayOfYear minus one days lands on the first of January; on day 40 of the
            // year the call is AddDays(-39).
            var yearToDateStart = DateTime.Today.Date.AddDays(-DateTime.Today.DayOfYear + 1); //1st of year
            // Year to date ends at the end of the current month, not today, so the remaining days
            // of this month are inside the range.
            var yearToDateEnd = currentMonthEnd;
            // Same value as yearToDateStart; the two ranges differ only in their end, month end
            // versus the 31st of December.
            var yearStart = DateTime.Today.Date.AddDays(-DateTime.Today.DayOfYear + 1); //1st of year
            var yearEnd = new DateTime(DateTime.Today.Year, 12, 31);

            //Actual
            this.filterConditionsActualVals = new Dictionary<SalesTagetDateRangeWidgetFilter, DataQueryFilterItem>
            {
                {
                    SalesTagetDateRangeWidgetFilter.ThisMonth,
                    new DataQueryFilterItem
                    {
                        DateFrom = currentMonthStart,
                        DateTo = currentMonthEnd,
                        WhereCondition = "CAST(SalesDocument_Date AS DATE) BETWEEN " + businessItem.Portal.DBHelper.GetTimeStamp(currentMonthStart, DateFormat.ShortDate) + " AND " +
                                        businessItem.Portal.DBHelper.GetTimeStamp(currentMonthEnd, DateFormat.ShortDate)
                    }
                },
                {
                    SalesTagetDateRangeWidgetFilter.NextMonth,
                    new DataQueryFilterItem
                    {
                        DateFrom = nextMonthStart,
                        DateTo = nextMonthEnd,
                        WhereCondition = "CAST(SalesDocument_Date AS DATE) BETWEEN " + businessItem.Portal.DBHelper.GetTimeStamp(nextMonthStart, DateFormat.ShortDate) + " AND " +
                                        businessItem.Portal.DBHelper.GetTimeStamp(nextMonthEnd, DateFormat.ShortDate)
                    }
                },
                {
                    SalesTagetDateRangeWidgetFilter.YearToDate,
                    new DataQueryFilterItem
                    {
                        DateFrom = yearToDateStart,
                        DateTo = yearToDateEnd,
                        WhereCondition = "CAST(SalesDocument_Date AS DATE) BETWEEN " + businessItem.Portal.DBHelper.GetTimeStamp(yearToDateStart, DateFormat.ShortDate) + " AND " +
                                        businessItem.Portal.DBHelper.GetTimeStamp(yearToDateEnd, DateFormat.ShortDate)
                    }
                },
                {
                    SalesTagetDateRangeWidgetFilter.Year,
                    new DataQueryFilterItem
                    {
                        DateFrom = yearStart,
                        DateTo = yearEnd,
                        WhereCondition = "CAST(SalesDocument_Date AS DATE) BETWEEN " + businessItem.Portal.DBHelper.GetTimeStamp(yearStart, DateFormat.ShortDate) + "  AND " +
                                         businessItem.Portal.DBHelper.GetTimeStamp(yearEnd, DateFormat.ShortDate) + " "
                    }
                },
            };
            //Targets
            var sqlWhereTrgt = "(CAST(slsTarget.SalesTarget_DateFrom AS DATE) >= START_DT and CAST(slsTarget.SalesTarget_DateTo AS DATE) <= END_DT\r\n" +
                               "                                or CAST(slsTarget.SalesTarget_DateFrom AS DATE) < START_DT and CAST(slsTarget.SalesTarget_DateTo AS DATE) >= START_DT\r\n" +
                               "                                or CAST(slsTarget.SalesTarget_DateFrom AS DATE) <= END_DT and CAST(slsTarget.SalesTarget_DateTo AS DATE) > END_DT\r\n" +
                               "                                )";
            // Each target condition is the shared template with START_DT and END_DT replaced by
            // database timestamp literals. Because AND binds tighter than OR, a target matches
            // when it lies wholly inside the period, when it starts before the period and ends on
            // or after its start, or when it starts on or before the period's end and ends after
            // it. As a result, any overlapping target matches, including one that spans the whole
            // period.
            this.filterConditionsTargetsVals = new Dictionary<SalesTagetDateRangeWidgetFilter, DataQueryFilterItem>
            {
                {
                    SalesTagetDateRangeWidgetFilter.ThisMonth,
                    new DataQueryFilterItem
                    {
                        DateFrom = currentMonthStart,
                        DateTo = currentMonthEnd,
                        WhereCondition = sqlWhereTrgt.
                                        Replace("START_DT", businessItem.Portal.DBHelper.GetTimeStamp(currentMonthStart, DateFormat.ShortDate)).
                                        Replace("END_DT", businessItem.Portal.DBHelper.GetTimeStamp(currentMonthEnd, DateFormat.ShortDate))
                    }
                },
                {
                    SalesTagetDateRangeWidgetFilter.NextMonth,
                    new DataQueryFilterItem
                    {
                        DateFrom = nextMonthStart,
                        DateTo = nextMonthEnd,
                        WhereCondition = sqlWhereTrgt.
                                        Replace("START_DT", businessItem.Portal.DBHelper.GetTimeStamp(nextMonthStart, DateFormat.ShortDate)).
                                        Replace("END_DT", businessItem.Portal.DBHelper.GetTimeStamp(nextMonthEnd, DateFormat.ShortDate))
                    }
                },
                {
                    SalesTagetDateRangeWidgetFilter.YearToDate,
                    new DataQueryFilterItem
                    {
                        DateFrom = yearToDateStart,
                        DateTo = yearToDateEnd,
                        WhereCondition = sqlWhereTrgt.
                                        Replace("START_DT", businessItem.Portal.DBHelper.GetTimeStamp(yearToDateStart, DateFormat.ShortDate)).
                                        Replace("END_DT", businessItem.Portal.DBHelper.GetTimeStamp(yearToDateEnd, DateFormat.ShortDate))
                    }
                },
                {
                    SalesTagetDateRangeWidgetFilter.Year,
                    new DataQueryFilterItem
                    {
                        DateFrom = yearStart,
                        DateTo = yearEnd,
                        WhereCondition = sqlWhereTrgt.
                                        Replace("START_DT", businessItem.Portal.DBHelper.GetTimeStamp(yearStart, DateFormat.ShortDate)).
                                        Replace("END_DT", businessItem.Portal.DBHelper.GetTimeStamp(yearEnd, DateFormat.ShortDate))
                    }
                },
            };

            // Loaded before the base Init is awaited; GetInfo passes this dictionary straight to
            // the view.
            this.companies = await dataProvider.GetAvailableCompaniesForSalesRole();

            return await base.Init(businessItem, dataProvider);
        }

        /// <summary>
        /// Every call re-initialises the same desktop item with a freshly built view info, then
        /// wraps it with the translated caption and the order business object's GUID.
        /// </summary>
        protected override DesktopItemInfo GetDesktopItem(NavigationItemInfo navigationItem)
        {
            this.desktopItem.Init(this.GetInfo());

            return new DesktopItemInfo(this.desktopItem, navigationItem)
            {
                Text = BusinessItem.Portal.Translation.GetTranslationText("Widgets.OrderManagement.MySalesOrdersCaption"),
                ItemGuid = this.ItemBOGuid,
            };
        }

        /// <summary>
        /// Connects the view to this controller through delegates, so rows are fetched and cells
        /// formatted only when the view calls back.
        /// </summary>
        private MySalesOrdersViewInfo GetInfo()
        {
            var info = new MySalesOrdersViewInfo
            {
                BusinessItem = this.BusinessItem,
            };
            // The view supplies the company id; GetItems runs the aggregate query for that
            // company.
            info.GetItemsFunc = this.GetItems;

            info.CompanyFilter = this.companies;
            info.PeriodFilter = this.GetTargetPeriodFilters();

            info.OpenItemAction = this.OpenItem;
            // No per-item actions are offered; the dictionary is empty rather than null.
            info.ItemActions = new Dictionary<CaptionInfo, Func<IInteractive, MySalesOrdersItemInfo, Task>>();
            info.CreateQuoteAction = this.CreateItem;
            // The create button shows only the 16x16 add icon, with empty text.
            info.CreateQuoteCaption = new CaptionInfo
            {
                Text = string.Empty,
                Image = this.BusinessItem.Portal.Images.GetImage("WidgetAddItem", new System.Drawing.Size(16, 16)),
            };
            // Label delegates ignore their argument and return fixed translated captions.
            info.OrderLabelColDataFunc = x => BusinessItem.Portal.Translation.GetTranslationText("Widgets.OrderManagement.OrderLbl");
            // The argument must be a MySalesOrdersItemInfo; any other type makes the cast return
            // null and the property access throw. The "N" format uses the current culture's group
            // separator and default decimals, so in en-US an OrderValue of 1234.5 with currency
            // EUR renders as "EUR 1,234.50".
            info.OrderValueColDataFunc = x =>
            {
                var obj = x as MySalesOrdersItemInfo;
                var strNum = obj.OrderValue.ToString("N", CultureInfo.CurrentCulture);
                return string.Format(obj.CompanyCurrency + " " + strNum);
            };
            info.InvoicedLabelColDataFunc = x => BusinessItem.Portal.Translation.GetTranslationText("Widgets.OrderManagement.InvoicedLbl");
            info.InvoicedValueColDataFunc = x =>
            {
                var obj = x as MySalesOrdersItemInfo;
                var strNum = obj.Invoiced.ToString("N", CultureInfo.CurrentCulture);
                return string.Format(obj.CompanyCurrency + " " + strNum);
            };
            info.PercentLabelColDataFunc = x => BusinessItem.Portal.Translation.GetTranslationText("Widgets.OrderManagement.PercentagesLbl");
            info.PercentValueColDataFunc = x =>
            {
                var obj = x as MySalesOrdersItemInfo;
                // PersentagesValue was already rounded to two places in GetItems, so an invoiced
                // share of one third is stored as 33.33 and shows as "33.33%" in en-US.
                return string.Format(obj.PersentagesValue.ToString("G", CultureInfo.CurrentCulture) + "%");
            };
            info.FilterIcon = this.BusinessItem.Portal.Images.GetImage("WidgetFilter", new System.Drawing.Size(16, 16));
            // Column captions use the current application style's font family at 24 points, bold.
            info.ColCaptionFont = new System.Drawing.Font(BusinessItem.Application.CurrentStyle.FontName, 24F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point);

            info.ValueColumnsPaddings = new System.Windows.Forms.Padding(0, 0, 0, 10);

            //Widget settings
            info.GetWidgetSettingsFunc = () => GetWidgetSettings<MySalesOrdersSettingsInfo>(this.WidgetSettingsKey);
            info.SaveWidgetSettingsAction = (settObj) =>
            {
                SaveWidgetSettings<MySalesOrdersSettingsInfo>(settObj, this.WidgetSettingsKey);
            };

            return info;
        }


        /// <summary>
        /// Keys match the four periods built in Init; each caption is translated and paired with a
        /// 16x16 icon.
        /// </summary>
        private Dictionary<SalesTagetDateRangeWidgetFilter, CaptionInfo> GetTargetPeriodFilters()
        {
            return new Dictionary<SalesTagetDateRangeWidgetFilter, CaptionInfo>
            {
                {
                    SalesTagetDateRangeWidgetFilter.ThisMonth, new CaptionInfo
                    {
                        Image = BusinessItem.Portal.Images.GetImage("ClbAppointmentsDay", new System.Drawing.Size(16, 16)),
                        Text = BusinessItem.Portal.Translation.GetTranslationText("SalesTagetDateRangeWidgetFilter.ThisMonth"),
                    }
                },
                {
                    SalesTagetDateRangeWidgetFilter.NextMonth, new CaptionInfo
                    {
                        Image = BusinessItem.Portal.Images.GetImage("ClbAppointmentsWeek", new System.Drawing.Size(16, 16)),
                        Text = BusinessItem.Portal.Translation.GetTranslationText("SalesTagetDateRangeWidgetFilter.NextMonth"),
                    }
                },
                {
                    SalesTagetDateRangeWidgetFilter.YearToDate, new CaptionInfo
                    {
                        Image = BusinessItem.Portal.Images.GetImage("ClbAppointmentNextWeek", new System.Drawing.Size(16, 16)),
                        Text = BusinessItem.Portal.Translation.GetTranslationText("YearToDate"),
                    }
                },
                {
                    SalesTagetDateRangeWidgetFilter.Year, new CaptionInfo
                    {
                        Image = BusinessItem.Portal.Images.GetImage("ClbAppointmentsAll", new System.Drawing.Size(16, 16)),
                        Text = BusinessItem.Portal.Translation.GetTranslationText("Year"),
                    }
                },
            };
        }

        /// <summary>
        /// Returns one element per currency code among the company's orders, or a single zero
        /// placeholder when the query yields no rows.
        /// </summary>
        private async Task<ICollection<MySalesOrdersItemInfo>> GetItems(IInteractive interactive, int companyID)
        {
            // tOrders selects the company's released order documents with no summary dimension,
            // together with their SalesDocument_AmountTotalCC. tInvoiceLines follows each order
            // item to the document items whose source-order item points at it and sums their
            // amount plus tax per order. The LEFT JOIN keeps orders without invoice lines, and SUM
            // skips their nulls, so uninvoiced orders still count toward OrdersValue. Grouping by
            // company and currency code gives one row per currency.
            var sql = $@"
                            ; WITH tOrders AS (
                        SELECT SalesDocument_Company_ID, SalesDocument_ID, SalesDocument_Number, SalesDocument_AmountTotalCC as QuotesVolumeValue, cur.Currency_Code
                        FROM terpSalesDocuments
                        join terpCurrencies cur on cur.Currency_ID = SalesDocument_CC_Currency_ID
                        WHERE 
                        SalesDocument_BOID = {Constants.Sales.Objects.Order.Id} and 
                        SalesDocument_Company_ID = {companyID} and SalesDocument_Edit_Status_Dimension_ID = {Constants.Sales.Dimensions.EditStatusReleased.Id}
                        and SalesDocument_Summary_Dimension_ID is null
                        )
                        , tInvoiceLines AS (
                        SELECT SalesDocument_ID AS Invoice_SourceOrder_ID, SUM(tInvoiceItems.SalesDocumentItem_AmountCC + tInvoiceItems.SalesDocumentItem_AmountTaxCC) AS InvoicedValue
                        FROM tOrders
                        JOIN terpSalesDocumentsItems tOrderItems ON SalesDocument_ID = tOrderItems.SalesDocumentItem_SalesDocument_ID
                        JOIN terpSalesDocumentsItems tInvoiceItems ON tInvoiceItems.SalesDocumentItem_SourceOrder_SalesDocumentItem_ID = tOrderItems.SalesDocumentItem_ID
                        GROUP BY SalesDocument_ID
                        )

                        SELECT SUM(QuotesVolumeValue) OrdersValue, SUM(InvoicedValue) InvoicedValue, Currency_Code as CompanyCurrency
                        FROM tOrders 
                        LEFT JOIN tInvoiceLines ON Invoice_SourceOrder_ID = SalesDocument_ID
                        Group by SalesDocument_Company_ID, Currency_Code";

            var result = await (this.BusinessItem.Portal.GetTableAsync(this.BusinessItem.ReplaceSQL(sql)));
            var rows = result.GetTableRows();

            if (rows.Any())
            {
                return rows.Select(row =>
                {
                    // A null InvoicedValue cell becomes zero; other values are converted to
                    // decimal from their string form.
                    var foundObj = new MySalesOrdersItemInfo
                    {
                        ItemId = new ItemUniqueId(Constants.Sales.Objects.Quote.Guid),
                        OrderValue = Convert.ToDecimal(row["OrdersValue"].ToString()),
                        Invoiced = row["InvoicedValue"] == null ? decimal.Zero : Convert.ToDecimal(row["InvoicedValue"].ToString()),
                        CompanyCurrency = row["CompanyCurrency"].ToString(),
                    };
                    // A zero order value yields a zero percentage instead of a decimal division by
                    // zero. Otherwise the result is the invoiced share times 100, rounded to two
                    // places: 250 invoiced of 1000 ordered gives 25.
                    foundObj.PersentagesValue = foundObj.OrderValue == decimal.Zero
                                                    ? decimal.Zero
                                                    : Math.Round(foundObj.Invoiced / foundObj.OrderValue * 100, 2);
                    return foundObj;
                }).ToList();
            }

            // With no rows, a single all-zero item with an empty currency is returned, so the view
            // still receives one entry to display.
            return new List<MySalesOrdersItemInfo>
                          {
                              new MySalesOrdersItemInfo
                              {
                                  ItemId = new ItemUniqueId(Constants.Sales.Objects.Quote.Guid),
                                  OrderValue = 0,
                                  Invoiced = 0,
                                  CompanyCurrency = "",
                                  PersentagesValue = 0
                              }
                          };
        }

        #region internal classes
        /// <summary>
        /// Holds one period's bounds and the SQL condition that Init builds for it.
        /// </summary>
        private class DataQueryFilterItem
        {
            public DateTime DateFrom { get; set; }
            public DateTime DateTo { get; set; }
            public string WhereCondition { get; set; }
        }
        #endregion
    }
}
