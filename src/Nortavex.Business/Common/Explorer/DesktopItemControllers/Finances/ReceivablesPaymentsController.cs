/*
 * Supplies a desktop widget that shows overdue receivables and payables totals for one company.
 * Init loads the companies available for the sales role before the base initialisation.
 * GetDesktopItem initialises the view with info built by GetInfo, which wires in callbacks:
 * GetItems for data, actions that open the outstanding-document views, column formatters, and
 * loading and saving of widget settings under one fixed key. When called with a company id,
 * GetItems runs two SQL queries in one batch, adds up the signed document totals by group
 * membership and returns a single item.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using Nortavex.BW2Client.Extensions;
using Nortavex.Common.Payments;
using Nortavex.Controls.Explorer;
using Nortavex.Controls.Explorer.DesktopItemViews.Finances;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Common.Explorer.DesktopItemControllers.Finances
{

    #region Finances Controller

    internal class ReceivablesPaymentsController : MyDeskBaseController<ReceivablesPaymentsViewInfo, ReceivablesPaymentsItemInfo>, IReceivablesPaymentsController
    {

        #region Consts

        /// <summary>
        /// Fixed GUID given to the desktop item as its ItemGuid.
        /// </summary>
        private string CustomGUID => "2c54de74-7b19-4e45-b04c-52678b696566";

        #endregion

        #region Fields

        private readonly IReceivablesPaymentsDesktopItem desktopItem;
        /// <summary>
        /// Filled by Init and passed to the view as CompanyFilter; it is null until Init has run.
        /// </summary>
        private IDictionary<int, Nortavex.Controls.CompanySite.EntityInfo> companies;

        #endregion

        #region Contructor

        public ReceivablesPaymentsController(IReceivablesPaymentsDesktopItem desktopItem)
        {
            this.desktopItem = desktopItem;
        }


        #endregion

        #region Properties

        protected override long BusinessObjectId => Constants.Sales.Objects.OutstandingCreditorsView.Id;

        protected override string ItemBOGuid => string.Empty;

        /// <summary>
        /// One key is used for both loading and saving, so settings persist per widget type, not
        /// per instance.
        /// </summary>
        private readonly string WidgetSettingsKey = "ReceivablesPayments_WidgetUserSetting";

        #endregion

        #region Overrides

        public override async Task<IDesktopItemController<ReceivablesPaymentsViewInfo>> Init(BusinessItem businessItem, DesktopItemDataProvider dataProvider)
        {
            // The companies are awaited and stored before base.Init runs.
            companies = await dataProvider.GetAvailableCompaniesForSalesRole();
            return await base.Init(businessItem, dataProvider);
        }

        protected override DesktopItemInfo GetDesktopItem(NavigationItemInfo navigationItem)
        {

            // The view is initialised with freshly built info each time a desktop item is
            // requested.
            desktopItem.Init(GetInfo());

            return new DesktopItemInfo(desktopItem, navigationItem)
            {
                Text = BusinessItem.Portal.Translation.GetTranslationText("Widgets.Finance.ReceivablesPaymentsCaption"),
                ItemGuid = CustomGUID,
                AddToolBarOpenAction = false
            };
        }

        #endregion

        #region Private Methods

        private ReceivablesPaymentsViewInfo GetInfo()
        {

            // The two open actions ignore their argument and open the whole outstanding list view.
            // ItemActions is empty, so no per-item actions are offered.
            var info = new ReceivablesPaymentsViewInfo
            {
                BusinessItem = BusinessItem,
                GetItemsFunc = GetItems,
                CompanyFilter = companies,
                OpenReceivablesItemAction = async (x) =>
                {
                    BusinessItem.CreateItem(Constants.Purchase.Objects.OutstandingDebtorsView.Guid).Show();
                    await Task.CompletedTask;
                },
                OpenPayableItemAction = async (x) =>
                {
                    BusinessItem.CreateItem(Constants.Sales.Objects.OutstandingCreditorsView.Guid).Show();
                    await Task.CompletedTask;
                },
                ItemActions = new Dictionary<CaptionInfo, Func<IInteractive, ReceivablesPaymentsItemInfo, Task>>(),
                ReceivablesLabelColDataFunc = x => BusinessItem.Portal.Translation.GetTranslationText("Widgets.Finance.ReceivablesLabel"),
                ReceivablesValueColDataFunc = x =>
                {
                    // Formats the amount with the current culture's "N" pattern and prefixes the
                    // currency code; for example, 1234.5 under en-US with code EUR gives "EUR
                    // 1,234.50".
                    var dataItem = x as ReceivablesPaymentsItemInfo;
                    string value = dataItem.OverdueReceivablesValue.ToString("N", CultureInfo.CurrentCulture);
                    return string.Format(dataItem.CompanyCurrency + " " + value);
                },
                OpenReceivablesIcon = BusinessItem.Portal.Images.GetImage("MenuMoreV",
                     new System.Drawing.Size(16, 16), ImageCache.MatchingRule.Exact),
                PayableLabelColDataFunc = x => BusinessItem.Portal.Translation.GetTranslationText("Widgets.Finance.PaymentsLabel"),
                PayableValueColDataFunc = x =>
                {
                    // Built the same way as the receivables value, but from OverduePayablesValue.
                    var dataItem = x as ReceivablesPaymentsItemInfo;
                    string value = dataItem.OverduePayablesValue.ToString("N", CultureInfo.CurrentCulture);
                    return string.Format(dataItem.CompanyCurrency + " " + value);
                },
                OpenPayableIcon = BusinessItem.Portal.Images.GetImage("MenuMoreV",
                     new System.Drawing.Size(16, 16), ImageCache.MatchingRule.Exact),
                FilterIcon = BusinessItem.Portal.Images.GetImage("WidgetFilter",
                     new System.Drawing.Size(16, 16), ImageCache.MatchingRule.Exact),
                ColCaptionFont = new Font(BusinessItem.Application.CurrentStyle.FontName, 24, FontStyle.Bold, GraphicsUnit.Point),
                ValueColumnsPaddings = new Padding(0, 0, 0, 10),
                GetWidgetSettingsFunc = () => GetWidgetSettings<ReceivablesPaymentsSettingsInfo>(WidgetSettingsKey),
                SaveWidgetSettingsAction = settObj => SaveWidgetSettings(settObj, WidgetSettingsKey)
            };

            return info;
        }

        private async Task<ICollection<ReceivablesPaymentsItemInfo>> GetItems(IInteractive interactive, int companyID)
        {

            var sqlCommands = new Dictionary<string, string>();

            // Selects sales documents of the given company whose BOID is in a member set (the
            // doubled braces leave a literal placeholder for ReplaceSQL) and whose status is the
            // debtor status. A document counts if it has no financial transfer and is not deleted,
            // or if it is deleted but has a transfer that has no delete transfer. Invoices count
            // only when their date is today or earlier; other document types count regardless of
            // date. Values are placed into the text with string.Format.
            var receivablesQuery =
                string.Format(@"
                                SELECT SalesDocument_BOID, SalesDocument_AmountTotalCC 
                                FROM terpSalesDocuments
                                 WHERE
                                 SalesDocument_Company_ID={0}
                                  AND
                                 SalesDocument_BOID IN ( [{{GetBusinessObjectMemberIDs(4284b34c-62b1-4e6e-bdcc-be088845aaf4)}}] )
                                  AND
                                 SalesDocument_Status_Dimension_ID IN ({1})
                                  AND
                                 ((SalesDocument_FinancialTransfer_ID IS NULL AND SalesDocument_Edit_Status_Dimension_ID <> {2}) 
                                  OR 
                                 (SalesDocument_Edit_Status_Dimension_ID={3} 
                                  AND 
                                 SalesDocument_FinancialTransfer_ID IS NOT NULL AND SalesDocument_Delete_FinancialTransfer_ID IS NULL))
                                  AND
                                (SalesDocument_BOID <> {4}
                                  OR
                                {5} >= SalesDocument_Date)
                                ", companyID, Constants.Sales.Dimensions.DocumentStatusDebtor.Id, Constants.Sales.Dimensions.EditStatusDeleted.Id, Constants.Sales.Dimensions.EditStatusDeleted.Id, Constants.Sales.Objects.Invoice.Id, BusinessItem.Portal.DBHelper.GetTimeStamp(DateTime.Today, Microsoft.VisualBasic.DateFormat.ShortDate));


            // Built the same way as the receivables query, but over purchase documents with the
            // released status, using the purchase invoice id for the date condition.
            var payableQuery =
                string.Format(@"
                                SELECT PurchaseDocument_BOID, PurchaseDocument_AmountTotalCC
                                FROM terpPurchaseDocuments
                                WHERE PurchaseDocument_Company_ID={0}
                                 AND
                                PurchaseDocument_BOID IN ( [{{GetBusinessObjectMemberIDs(4a317c30-c5a4-46f6-839a-793bdbb6ffa9)}}] )
                                 AND
                                PurchaseDocument_Status_Dimension_ID IN ({1})
                                 AND
                                ((PurchaseDocument_FinancialTransfer_ID IS NULL AND PurchaseDocument_Edit_Status_Dimension_ID <> {2}) 
                                 OR 
                                (PurchaseDocument_Edit_Status_Dimension_ID={3} 
                                 AND 
                                PurchaseDocument_FinancialTransfer_ID IS NOT NULL 
                                 AND 
                                PurchaseDocument_Delete_FinancialTransfer_ID IS NULL))
                                 AND
                                (PurchaseDocument_BOID <> {4}
                                 OR
                                {5} >= PurchaseDocument_Date)
                                ",
                   companyID,
                   Constants.Purchase.Dimensions.DocumentStatusReleased.Id,
                   Constants.Sales.Dimensions.EditStatusDeleted.Id,
                   Constants.Sales.Dimensions.EditStatusDeleted.Id,
                   Constants.Purchase.Objects.Invoice.Id,
                   BusinessItem.Portal.DBHelper.GetTimeStamp(DateTime.Today, Microsoft.VisualBasic.DateFormat.ShortDate)

                   );


            // ReplaceSQL expands the placeholders before both queries are sent together in one
            // GetTablesAsync call; the dictionary keys name the result tables read below.
            sqlCommands.Add("receivablesSQL", BusinessItem.ReplaceSQL(receivablesQuery, false, null, false));
            sqlCommands.Add("payableSQL", BusinessItem.ReplaceSQL(payableQuery, false, null, false));

            var groups = await BusinessItem.Portal.GetTablesAsync(sqlCommands);

            var receivablesTable = groups["receivablesSQL"].GetTableRows().ToList();

            decimal receivablesValue = 0;

            // The sign comes from group membership: a document in the positive-balance group is
            // subtracted and one in the negative-balance group is added; rows in neither group are
            // skipped. Example: a row of 100 in the positive group and a row of 30 in the negative
            // group give -70.
            for (int i = 0; i < receivablesTable.Count; i++)
            {

                long businessObjectId = Convert.ToInt64(receivablesTable[i]["SalesDocument_BOID"]);
                decimal documentTotal = Convert.ToDecimal(receivablesTable[i]["SalesDocument_AmountTotalCC"]);

                if (Constants.Sales.Groups.DebtorPositiveBalance.IsMember(businessObjectId))
                {
                    receivablesValue -= documentTotal;
                }
                else if (Constants.Sales.Groups.DebtorNegativeBalance.IsMember(businessObjectId))
                {
                    receivablesValue += documentTotal;
                }
            }

            var payableTable = groups["payableSQL"].GetTableRows().ToList();

            decimal payableAmount = 0;

            // Payable rows use the same sign rule with the creditor groups.
            for (int i = 0; i < payableTable.Count; i++)
            {

                long businessObjectId = Convert.ToInt64(payableTable[i]["PurchaseDocument_BOID"]);
                decimal documentTotal = Convert.ToDecimal(payableTable[i]["PurchaseDocument_AmountTotalCC"]);

                if (Constants.Purchase.Groups.CreditorPositiveBalance.IsMember(businessObjectId))
                {
                    payableAmount -= documentTotal;
                }
                else if (Constants.Purchase.Groups.CreditorNegativeBalance.IsMember(businessObjectId))
                {
                    payableAmount += documentTotal;
                }
            }

            // Only one item is built per company. Its ItemId comes from the sales target GUID, and
            // the currency code is read from the company's currency.
            var receivablesPaymentsItem = new ReceivablesPaymentsItemInfo
            {
                ItemId = new ItemUniqueId(Constants.Sales.Objects.SalesTarget.Guid),
                OverduePayablesValue = payableAmount,
                OverdueReceivablesValue = receivablesValue,
                CompanyCurrency = CurrencyCalculatorFactory.Instance.GetCompanyCurrency(companyID).Code
            };

            // Always a one-element list; when both queries return no rows, the item carries zero
            // for both totals.
            return new List<ReceivablesPaymentsItemInfo>() { receivablesPaymentsItem };
        }

        #endregion

    }

    #endregion
}
