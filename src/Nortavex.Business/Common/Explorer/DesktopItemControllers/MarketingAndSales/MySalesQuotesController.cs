/*
 * Supplies a sales-quotes widget with its view settings and data. Init loads the companies
 * available to the sales role, then hands over to the base controller. GetDesktopItem initialises
 * the desktop item with the view info built by GetInfo. The view later calls GetItems with a
 * chosen company ID to get the summed volume of that company's released quotes, one row per
 * currency. Widget settings are read and saved under a fixed key through the base class.
 */
using OblaTec.BW2Browser;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants;
using Nortavex.Controls.CompanySite;
using Nortavex.Controls.Explorer;
using Nortavex.Controls.Explorer.DesktopItemViews;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;
using Nortavex.Controls.Explorer.DesktopItemViews.MarketingAndSales;
using Nortavex.ObjectModel;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using OblaTec.BW2Browser.BusinessObjects;
using System.Drawing;

namespace Nortavex.Business.Common.Explorer.DesktopItemControllers.MarketingAndSales
{
    /// <summary>
    /// An implementation of the IMySalesQuotesController interface that is used to sales widget manipulation.
    /// </summary> 
    internal class MySalesQuotesController : MyDeskBaseController<MySalesQuotesViewInfo, MySalesQuotesItemInfo>, IMySalesQuotesController
    {
        private readonly IMySalesQuotesDesktopItem desktopItem;
        /// <summary>
        /// Companies keyed by ID, filled by Init and handed to the view as its company filter; it
        /// stays null until Init has run.
        /// </summary>
        private System.Collections.Generic.IDictionary<int, EntityInfo> companies;
        protected override long BusinessObjectId => Constants.Sales.Objects.QuoteList.Id;
        protected override string ItemBOGuid => Constants.Sales.Objects.Quote.Guid;

        /// <summary>
        /// Key under which this widget's user settings are stored and read through the base class
        /// helpers.
        /// </summary>
        private readonly string WidgetSettingsKey = "MySalesQuotes_WidgetUserSetting";

        public MySalesQuotesController(IMySalesQuotesDesktopItem desktopItem)
        {
            this.desktopItem = desktopItem;
        }

        public override async Task<IDesktopItemController<MySalesQuotesViewInfo>> Init(BusinessItem businessItem, DesktopItemDataProvider dataProvider)
        {
            // The companies are loaded first, so the field is already set before base.Init
            // continues.
            companies = await dataProvider.GetAvailableCompaniesForSalesRole();
            return await base.Init(businessItem, dataProvider);
        }

        protected override DesktopItemInfo GetDesktopItem(NavigationItemInfo navigationItem)
        {
            desktopItem.Init(GetInfo());
            return new DesktopItemInfo(desktopItem, navigationItem)
            {
                Text = BusinessItem.Portal.Translation.GetTranslationText("Widgets.Sales.MySalesQuotesCaption"),
                ItemGuid = ItemBOGuid
            };
        }

        private MySalesQuotesViewInfo GetInfo()
        {
            return new MySalesQuotesViewInfo
            {
                BusinessItem = this.BusinessItem,
                GetItemsFunc = GetItems,
                CompanyFilter = this.companies,
                FilterCaptions = GetDefaultFilters(),
                OpenItemAction = OpenItem,
                ItemActions = new Dictionary<CaptionInfo, Func<IInteractive, MySalesQuotesItemInfo, Task>>(),
                CreateQuoteAction = CreateItem,
                CreateQuoteCaption = new CaptionInfo
                                     {
                                         Text = string.Empty,
                                         Image = BusinessItem.Portal.Images.GetImage("WidgetAddItem", new Size(16, 16))
                                     },
                QuotesLabelColDataFunc = x =>
                {
                    // The label column shows the same translated caption for every item; the
                    // argument is not read.
                    return BusinessItem.Portal.Translation.GetTranslationText("Widgets.Sales.QuotesVolumeLbl");
                },
                QuotesValueColDataFunc = x =>
                {
                    var quote = x as MySalesQuotesItemInfo;
                    // The "N" format groups digits and uses the current culture's decimal digits;
                    // in a culture with two decimals, 1234.5 with currency EUR becomes "EUR
                    // 1,234.50" in the returned text.
                    var quoteInfo = quote.QuotesVolumeValue.ToString("N", CultureInfo.CurrentCulture);
                    return string.Format(quote.CompanyCurrency + " " + quoteInfo);
                },
                FilterIcon = BusinessItem.Portal.Images.GetImage("WidgetFilter", new Size(16, 16)),
                ColCaptionFont = new Font(this.BusinessItem.Application.CurrentStyle.FontName, 24, FontStyle.Bold, GraphicsUnit.Point),
                ValueColumnsPaddings = new Padding(0, 0, 0, 10),
                GetWidgetSettingsFunc = () => base.GetWidgetSettings<MySalesQuotesSettingsInfo>(this.WidgetSettingsKey),
                SaveWidgetSettingsAction = (MySalesQuotesSettingsInfo settObj) => base.SaveWidgetSettings(settObj, this.WidgetSettingsKey)
            };
        }
        private async Task<ICollection<MySalesQuotesItemInfo>> GetItems(IInteractive interactive, int companyID)
        {
            // The CTE keeps one company's released quotes with their totals in company currency,
            // and the outer query sums them per company and currency, so a company yields one row
            // per currency used.
            var sqlTemplate =
@";WITH tOffers AS (
SELECT SalesDocument_Company_ID, SalesDocument_ID, SalesDocument_Number
, SalesDocument_AmountTotalCC as QuotesVolumeValue, Currency_Code
FROM terpSalesDocuments
JOIN terpCurrencies ON Currency_ID = SalesDocument_CC_Currency_ID
WHERE 
SalesDocument_BOID = {0} AND
SalesDocument_Company_ID = {1} AND
SalesDocument_Edit_Status_Dimension_ID = {2}
)
SELECT SUM(QuotesVolumeValue) QuotesVolumeValue, Currency_Code AS CompanyCurrency
FROM tOffers
GROUP BY SalesDocument_Company_ID, Currency_Code";
            // Placeholders are filled in order: {0} is the quote business object ID, {1} the
            // company ID from the view, and {2} the released edit status. The result then goes
            // through ReplaceSQL before it runs.
            var sql = string.Format(sqlTemplate, Constants.Sales.Objects.Quote.Id, companyID, Constants.Sales.Dimensions.EditStatusReleased.Id);
            var rows = (await this.BusinessItem.Portal.GetTableAsync(this.BusinessItem.ReplaceSQL(sql))).GetTableRows();
            // With no released quotes, a single zero item with an empty currency is returned, so
            // the view still has a value to show instead of an empty list.
            if (!rows.Any())
            {
                var noData = new List<MySalesQuotesItemInfo>();
                noData.Add(new MySalesQuotesItemInfo()
                {
                    ItemId = new ItemUniqueId(Constants.Sales.Objects.Quote.Guid),
                    QuotesVolumeValue = 0M,
                    CompanyCurrency = ""

                }
                );
                return noData;
            }
            // Each row's sum is turned to text and parsed back by Convert.ToDecimal in the current
            // culture. Every item gets the generic quote GUID as its ID, not a record ID.
            return rows.Select(row => new MySalesQuotesItemInfo()
            {
                ItemId = new ItemUniqueId(Constants.Sales.Objects.Quote.Guid),
                QuotesVolumeValue = System.Convert.ToDecimal(row["QuotesVolumeValue"].ToString()),
                CompanyCurrency = row["CompanyCurrency"].ToString()
            }).ToList();
        }
    }
}
