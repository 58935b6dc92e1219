/*
 * Builds a finance widget that shows, for one company, the net overdue receivables and the net
 * overdue payables in that company's currency. Init loads the companies the sales role may see.
 * GetDesktopItem then builds the view description in GetInfo and hands it to the injected desktop
 * item. The view calls back into GetItems with a company ID. GetItems sends one sales query and
 * one purchase query in a single batch, sums the signed amounts per document group and returns
 * them as one item, which the label and value delegates format for display.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Microsoft.VisualBasic;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Threading.Tasks;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.CompanySite;
using Nortavex.Controls.Explorer;
using Nortavex.Controls.Explorer.DesktopItemViews.Finances;
using Nortavex.Business;
using System.Linq;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Common.Explorer.DesktopItemControllers.Finances
{
    class OverdueReceivablesPaymentsController : MyDeskBaseController<OverdueReceivablesPaymentsViewInfo, OverdueReceivablesPaymentsItemInfo>, IOverdueReceivablesPaymentsController,
        IDesktopItemController<OverdueReceivablesPaymentsViewInfo>
    {
        /// <summary>
        /// Injected view that GetDesktopItem initialises with the view description and wraps in the
        /// returned DesktopItemInfo.
        /// </summary>
        private readonly IOverdueReceivablesPaymentsDesktopItem desktopItem;
        /// <summary>
        /// Maps company IDs to company info for the sales role. Init sets it and GetInfo passes it
        /// to the view as CompanyFilter, so it is null until Init has run.
        /// </summary>
        private IDictionary<int, EntityInfo> companies;

        /// <summary>
        /// Key passed to both GetWidgetSettings and SaveWidgetSettings, so reads and writes of this
        /// widget's user settings go to the same entry.
        /// </summary>
        private const string WidgetSettingsKey = "OverdueReceivablesPayments_WidgetUserSetting";
        /// <summary>
        /// Fixed GUID used as this widget's ItemGuid, since ItemBOGuid is empty for this
        /// controller.
        /// </summary>
        private string CustomGUID => "7db90c00-fb74-43cc-9745-d35c3c4a53cf";

        protected override long BusinessObjectId => Constants.Sales.Objects.OutstandingCreditorsView.Id;
        protected override string ItemBOGuid => "";

        public OverdueReceivablesPaymentsController(IOverdueReceivablesPaymentsDesktopItem desktopItem) {
            this.desktopItem = desktopItem;
        }

        /// <summary>
        /// Awaits the company list before delegating to the base Init, so companies is filled
        /// before any later GetInfo call copies it into the view.
        /// </summary>
        public override async Task<IDesktopItemController<OverdueReceivablesPaymentsViewInfo>> Init(BusinessItem businessItem, DesktopItemDataProvider dataProvider)
        {
            companies = await dataProvider.GetAvailableCompaniesForSalesRole();
            return await base.Init(businessItem, dataProvider);
        }

        protected override DesktopItemInfo GetDesktopItem(NavigationItemInfo navigationItem)
        {
            // The view is initialised with the description before it is wrapped, and each call
            // builds a fresh description through GetInfo.
            desktopItem.Init(GetInfo());
            return new DesktopItemInfo(desktopItem, navigationItem)
            {
                Text = BusinessItem.Portal.Translation.GetTranslationText("Widgets.Finance.OverdueReceivablesPaymentsCaption"),
                ItemGuid = CustomGUID,
                AddToolBarOpenAction = false
            };
        }

        private OverdueReceivablesPaymentsViewInfo GetInfo()
        {
            var viewInfo = new OverdueReceivablesPaymentsViewInfo
            {
                BusinessItem = BusinessItem,
                GetItemsFunc = GetItems,
                CompanyFilter = companies,
                OpenReceivablesItemAction = new Func<IInteractive, Task>(async x =>
                {
                    // The lambda awaits no work of its own, so it ends on an already finished task
                    // to fit the async delegate signature.
                    var item = BusinessItem.CreateItem(Constants.Purchase.Objects.OutstandingDebtorsView.Guid, false);
                    item.Show();
                    await Task.CompletedTask;
                }),
                OpenPayableItemAction = new Func<IInteractive, Task>(async x =>
                {
                    // Same pattern as the receivables action, but it opens the sales
                    // OutstandingCreditorsView object instead.
                    var item = BusinessItem.CreateItem(Constants.Sales.Objects.OutstandingCreditorsView.Guid, false);
                    item.Show();
                    await Task.CompletedTask;
                }),

                ItemActions = new Dictionary<CaptionInfo, Func<IInteractive, OverdueReceivablesPaymentsItemInfo, Task>>
                {

                },

                ReceivablesLabelColDataFunc = x => { return BusinessItem.Portal.Translation.GetTranslationText("Widgets.Finance.OverdueReceivablesLabel"); },
                ReceivablesValueColDataFunc = x => 
                {
                    // Formats the receivables total with the current culture's number format and
                    // prefixes the currency code. For example, 1234.5 in an en-US culture with
                    // code EUR becomes EUR 1,234.50.
                    var overdueReceivablesPaymentsItemInfo = x as OverdueReceivablesPaymentsItemInfo;
                    var valueString = overdueReceivablesPaymentsItemInfo.OverdueReceivablesValue.ToString("N", CultureInfo.CurrentCulture);
                    return String.Format(overdueReceivablesPaymentsItemInfo.CompanyCurrency + " " + valueString);
                },
                OpenReceivablesIcon = BusinessItem.Portal.Images.GetImage("MenuMoreV", new System.Drawing.Size(16, 16)),
                PayableLabelColDataFunc = x => { return BusinessItem.Portal.Translation.GetTranslationText("Widgets.Finance.OverduePaymentsLabel"); },
                PayableValueColDataFunc = x =>
                {
                    
                    // Same formatting as the receivables column, applied to the payables total.
                    var overdueReceivablesPaymentsItemInfo = x as OverdueReceivablesPaymentsItemInfo;
                    var valueString = overdueReceivablesPaymentsItemInfo.OverduePayablesValue.ToString("N", CultureInfo.CurrentCulture);
                    return String.Format(overdueReceivablesPaymentsItemInfo.CompanyCurrency + " " + valueString);
                },
                OpenPayableIcon = BusinessItem.Portal.Images.GetImage("MenuMoreV", new System.Drawing.Size(16, 16)),
                FilterIcon = BusinessItem.Portal.Images.GetImage("WidgetFilter", new System.Drawing.Size(16, 16)),
                ColCaptionFont = new Font(BusinessItem.Application.CurrentStyle.FontName, 24, FontStyle.Bold, GraphicsUnit.Point),
                ValueColumnsPaddings = new System.Windows.Forms.Padding(0, 0, 0, 10),

                GetWidgetSettingsFunc = () => GetWidgetSettings<OverdueReceivablesPaymentsSettingsInfo>(WidgetSettingsKey),
                SaveWidgetSettingsAction = settObj => SaveWidgetSettings(settObj, WidgetSettingsKey),
            };

            return viewInfo;
        }

        /// <summary>
        /// Runs both overdue queries for one company in a single batched call and returns a
        /// one-element list holding the two net totals and the company's currency code.
        /// </summary>
        private async Task<ICollection<OverdueReceivablesPaymentsItemInfo>> GetItems(IInteractive interactive,
            int companyID)
        {
            Dictionary<string, string> queries = new Dictionary<string, string>();

            // Selects the given company's sales documents whose type belongs to the business
            // object group in the template placeholder and whose status is the debtor status. A
            // document qualifies if it has no financial transfer and is not deleted, or if it was
            // deleted after its transfer and the deletion has no transfer yet. Invoices also need
            // a due date on or before today, while other types count regardless of due date.
            // Doubled braces become single braces in the interpolated string, so the placeholder
            // reaches ReplaceSQL intact.
            var salesDocumentSQL = 
                $@"
                                SELECT SalesDocument_BOID, SalesDocument_AmountTotalCC
                                FROM terpSalesDocuments
                                 WHERE
                                 SalesDocument_Company_ID={companyID}
                                  AND
                                 SalesDocument_BOID IN ( [{{GetBusinessObjectMemberIDs(4284b34c-62b1-4e6e-bdcc-be088845aaf4)}}] )
                                  AND
                                 SalesDocument_Status_Dimension_ID IN ({Business.Constants.Sales.Dimensions.DocumentStatusDebtor.Id})
                                  AND
                                 ((SalesDocument_FinancialTransfer_ID IS NULL AND SalesDocument_Edit_Status_Dimension_ID <> {Business.Constants.Sales.Dimensions.EditStatusDeleted.Id}) OR (SalesDocument_Edit_Status_Dimension_ID={Business.Constants.Sales.Dimensions.EditStatusDeleted.Id} AND SalesDocument_FinancialTransfer_ID IS NOT NULL AND SalesDocument_Delete_FinancialTransfer_ID IS NULL))
                                  AND
                                (SalesDocument_BOID <> {Business.Constants.Sales.Objects.Invoice.Id}
                                    OR
                                {BusinessItem.Portal.DBHelper.GetTimeStamp(DateTime.Today.Date,DateFormat.ShortDate)} >= SalesDocument_DateDue)
                                
                                ";

            // Mirrors the sales query for purchase documents: it uses the released status and
            // compares purchase invoices' due dates against today.
            var purchaseDocumentSQL =
                    $@"
                                SELECT  PurchaseDocument_BOID, PurchaseDocument_AmountTotalCC
                                FROM terpPurchaseDocuments
                                WHERE PurchaseDocument_Company_ID={companyID}
                                 AND
                                PurchaseDocument_BOID IN ( [{{GetBusinessObjectMemberIDs(4a317c30-c5a4-46f6-839a-793bdbb6ffa9)}}] )
                                 AND
                                  PurchaseDocument_Status_Dimension_ID IN ({Business.Constants.Purchase.Dimensions.DocumentStatusReleased.Id})
                                  AND
                                 ((PurchaseDocument_FinancialTransfer_ID IS NULL AND PurchaseDocument_Edit_Status_Dimension_ID <> {Business.Constants.Sales.Dimensions.EditStatusDeleted.Id}) OR (PurchaseDocument_Edit_Status_Dimension_ID={Business.Constants.Sales.Dimensions.EditStatusDeleted.Id} AND PurchaseDocument_FinancialTransfer_ID IS NOT NULL AND PurchaseDocument_Delete_FinancialTransfer_ID IS NULL))
                                 AND
                                (PurchaseDocument_BOID <> {Business.Constants.Purchase.Objects.Invoice.Id}
                                OR
                                {BusinessItem.Portal.DBHelper.GetTimeStamp(DateTime.Today.Date,DateFormat.ShortDate)} >= PurchaseDocument_DateDue)
                                ";

            // The dictionary keys name the result tables, so the lookups into combinedResult below
            // must use the same keys.
            queries.Add("receivablesSQL", BusinessItem.ReplaceSQL(salesDocumentSQL));
            queries.Add("payableSQL", BusinessItem.ReplaceSQL(purchaseDocumentSQL));

            var combinedResult = await BusinessItem.Portal.GetTablesAsync(queries);

            var salesDocumentsResult = combinedResult["receivablesSQL"].GetTableRows().ToList();
            // Stays 0 when the query returns no rows.
            decimal overdueReceivablesValue = 0;

            for (int i = 0; i < salesDocumentsResult.Count; i++)
            {
                var dataRow = salesDocumentsResult[i];

                var boid = Convert.ToInt64(dataRow["SalesDocument_BOID"]);
                var amountTotalCC = Convert.ToDecimal(dataRow["SalesDocument_AmountTotalCC"]);

                // Documents in the positive-balance group are subtracted, documents in the
                // negative-balance group are added, and documents in neither group are ignored.
                // For example, rows of 100 in the positive group and 30 in the negative group give
                // -100 + 30 = -70.
                if (Constants.Sales.Groups.DebtorPositiveBalance.IsMember(boid))
                    overdueReceivablesValue -= amountTotalCC;
                else if (Constants.Sales.Groups.DebtorNegativeBalance.IsMember(boid))
                    overdueReceivablesValue += amountTotalCC;
            }

            var purchaseDocumentsResult = combinedResult["payableSQL"].GetTableRows().ToList();
            decimal overduePayablesValue = 0;

            for (int i = 0; i < purchaseDocumentsResult.Count; i++)
            {
                var dataRow = purchaseDocumentsResult[i];

                var boid = Convert.ToInt64(dataRow["PurchaseDocument_BOID"]);
                var amountTotalCC = Convert.ToDecimal(dataRow["PurchaseDocument_AmountTotalCC"]);

                // Same signed summation as for receivables, using the creditor balance groups.
                if (Constants.Purchase.Groups.CreditorPositiveBalance.IsMember(boid))
                    overduePayablesValue -= amountTotalCC;
                else if (Constants.Purchase.Groups.CreditorNegativeBalance.IsMember(boid))
                    overduePayablesValue += amountTotalCC;
            }

            // Exactly one item is returned, and the view reads both totals from it. The currency
            // code belongs to the company whose ID was queried.
            var viewInfos = new List<OverdueReceivablesPaymentsItemInfo>()
                {
                    new OverdueReceivablesPaymentsItemInfo
                    {
                        ItemId = new ItemUniqueId(Constants.Sales.Objects.SalesTarget.Guid),
                        OverduePayablesValue = overduePayablesValue,
                        OverdueReceivablesValue = overdueReceivablesValue,
                        CompanyCurrency = CurrencyCalculatorFactory.Instance.GetCompanyCurrency(companyID).Code
                    }
                };
            
            return viewInfos;
        }
    }
}
