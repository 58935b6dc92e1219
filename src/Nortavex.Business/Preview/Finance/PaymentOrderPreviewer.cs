/*
 * Previews one payment order as a header and a grid of items. The items come from purchase
 * documents for creditor orders or from sales documents for debtor orders. InitPreviewer reads the
 * order type from the view layout and builds a row mapper for each type. CreateViewControl
 * configures the control for that type and restores the user's saved grid layout. GetModel sends
 * the header query and the matching items query in one call and maps the results into the model.
 * OnSaveLayout writes the grid layout back under the same key. GetModel needs InitPreviewer to
 * have run first, because ItemsSelectFuncs is null until then.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Preview.PaymentOrder;
using Nortavex.Previews.Models;
using Nortavex.Previews.Previewer;
using Nortavex.Utils;
using Control = OblaTec.BW2Browser.Forms.Control;

namespace Nortavex.Business.Preview.Finance
{
    /// <summary>
    /// The generic arguments set the model that GetModel returns, the control that
    /// CreateViewControl builds and the view's custom info type.
    /// </summary>
    public class PaymentOrderPreviewer : PreviewerBase<PaymentOrderModel, PaymentOrderControl, ViewCustomInfo>
    {
        private const string GeneralSQL = @"
SELECT 
	PaymentOrder_BankAccount_ID,
	PaymentOrder_Name,
	PaymentOrder_Personnel_ID,
	PaymentOrder_Status_Dimension_ID
FROM terpPaymentOrders
WHERE PaymentOrder_ID = @selectedItemId";

        /// <summary>
        /// Keyed by order type; GetModel looks up the entry for the current type, so a type with no
        /// entry here throws KeyNotFoundException when the preview loads.
        /// </summary>
        private readonly IDictionary<PaymentOrderTypeEnum, string> ItemsSQLs =
            new Dictionary<PaymentOrderTypeEnum, string>
            {
                {
                    PaymentOrderTypeEnum.Creditor, @"
SELECT 
	PurchaseDocument_BOID,
	PurchaseDocument_Priority_Dimension_ID,
	PurchaseDocument_Flag_Dimension_ID,
	PurchaseDocument_ID,
	PurchaseDocument_Date,
	PurchaseDocument_Account_ID,
	PurchaseDocument_AmountTotal,
	PurchaseDocument_CashDiscount,
	PurchaseDocument_Currency_ID,
	PurchasePaymentOrderItem_InstructionDate,
	PurchasePaymentOrderItem_PaymentDate,
	PurchasePaymentOrderItem_CurrencyRate,
	PurchasePaymentOrderItem_Status,
	PurchasePaymentOrderItem_ErrorMessage,
	PurchasePaymentOrderItem_Amount
FROM terpPurchasePaymentOrdersItems 
JOIN terpPurchaseDocuments ON PurchasePaymentOrderItem_PurchaseDocument_ID = PurchaseDocument_ID
WHERE PurchasePaymentOrderItem_PaymentOrder_ID = @selectedItemId"
                },
                {
                    PaymentOrderTypeEnum.Debtor, @"
SELECT 
    SalesDocument_BOID,
    SalesDocument_Priority_Dimension_ID,
    SalesDocument_Flag_Dimension_ID,
    SalesDocument_ID,
    SalesDocument_Date,
    SalesDocument_Account_ID,
    SalesPaymentOrderItem_Amount,
    SalesDocument_AmountTotal,
    SalesDocument_Currency_ID,
    SalesPaymentOrderItem_InstructionDate,
    SalesPaymentOrderItem_PaymentDate,
    SalesPaymentOrderItem_CurrencyRate,
    SalesPaymentOrderItem_Status,
    SalesPaymentOrderItem_ErrorMessage
FROM terpSalesPaymentOrdersItems 
JOIN terpSalesDocuments ON SalesPaymentOrderItem_SalesDocument_ID = SalesDocument_ID
WHERE SalesPaymentOrderItem_PaymentOrder_ID = @selectedItemId"
                }
            };

        /// <summary>
        /// Turns stored ids into display texts in the requested cache format. The header uses Long
        /// for the bank and Medium for the employee and status. Creditor rows use Medium for the
        /// currency, and debtor rows use Short.
        /// </summary>
        private readonly IBusinessItemTextService businessItemTextService;

        /// <summary>
        /// Set in InitPreviewer. One value picks three things: the items query in GetModel, the row
        /// mapper, and the Type passed to the control in CreateViewControl.
        /// </summary>
        private PaymentOrderTypeEnum paymentOrderType;
        /// <summary>
        /// Each mapper turns one item row into a PaymentOrderItemModel. The status text is looked
        /// up through a translation key built from the raw status value, so a status of 3 gives
        /// "PaymentOrderItemStatus_3". The error message stays null when the column is null. Only
        /// the creditor mapper sets CashDiscount, because only the purchase query selects it.
        /// </summary>
        private IDictionary<PaymentOrderTypeEnum, Func<ITableRow, PaymentOrderItemModel>> ItemsSelectFuncs;

        /// <summary>
        /// Built from the previewer type and the preview name, so each preview keeps its own saved
        /// grid layout.
        /// </summary>
        private string UserGridSettingsKey => GetType().Name + "_" + Preview.Name + "_Grid";

        /// <summary>
        /// The text service is kept for use in the row mappers and in GetModel.
        /// </summary>
        public PaymentOrderPreviewer(IBusinessItemTextService businessItemTextService)
        {
            this.businessItemTextService = businessItemTextService;
        }

        /// <summary>
        /// backColor is passed unchanged into the control options.
        /// </summary>
        protected override PaymentOrderControl CreateViewControl(Color backColor)
        {
            var viewControl = new PaymentOrderControl();
            // Uses paymentOrderType, so InitPreviewer has to run before the control is created.
            var options = new PaymentOrderOptions
            {
                Type = paymentOrderType,
                BackColor = backColor,
                Translation = DataProvider.Portal.Translation,
                Images = DataProvider.Portal.Images,
                Skin = DataProvider.Host.Skin,
            };
            // Init runs before the saved layout is restored, so the stored grid layout is applied
            // to a control whose type, skin and translations are already set.
            viewControl.Init(options);
            // The key is the one OnSaveLayout writes. The restored layout therefore belongs to
            // this previewer type and preview name only.
            DataProvider.UserSettings.LoadUserSetting(
                UserGridSettingsKey,
                s => viewControl.RestoreGridLayoutFromStream(s),
                v => v.GetStream()
            );
            return viewControl;
        }

        /// <summary>
        /// base.OnSaveLayout runs first. The grid layout is saved only once a view control exists.
        /// </summary>
        public override void OnSaveLayout()
        {
            base.OnSaveLayout();

            // No view control has been created yet, so there is no grid layout to save.
            if (ViewControl == null) return;

            // Writes the control's current grid layout under the same key that CreateViewControl
            // reads it back from.
            DataProvider.UserSettings.SaveUserSetting(UserGridSettingsKey, s => ViewControl.SaveGridLayoutToStream(s));
        }

        /// <summary>
        /// Sets paymentOrderType and ItemsSelectFuncs, which GetModel and CreateViewControl both
        /// rely on. For example, a layout XML that deserializes to Debtor selects the sales query
        /// and the sales mapper.
        /// </summary>
        protected override void InitPreviewer()
        {
            base.InitPreviewer();

            // With no custom layout info the view falls back to purchase documents; otherwise the
            // layout XML names the order type, and it picks both the items query and the row
            // mapper.
            paymentOrderType = ViewType.CustomLayoutInfo == null
                ? PaymentOrderTypeEnum.Creditor
                : ViewType.CustomLayoutInfo.OuterXml.Deserialize<PaymentOrderTypeEnum>();

            // Built here rather than as a field initializer because the lambdas read DataProvider
            // and businessItemTextService from the instance. Each mapper reads only the columns
            // its own query in ItemsSQLs selects, so a column renamed or dropped in one query must
            // be changed in its mapper too.
            ItemsSelectFuncs =
                new Dictionary<PaymentOrderTypeEnum, Func<ITableRow, PaymentOrderItemModel>>
                {
                    {
                        PaymentOrderTypeEnum.Creditor, row =>
                            new PaymentOrderItemModel
                            {
                                TypePictureName =
                                    DataProvider.Portal.Cache.GetItemTextPictureName(
                                        Convert.ToInt64(row["PurchaseDocument_BOID"])),
                                PriorityPictureName =
                                    DataProvider.Portal.Cache.GetItemTextPictureName(
                                        Convert.ToInt64(row["PurchaseDocument_Priority_Dimension_ID"])),
                                FlagPictureName =
                                    DataProvider.Portal.Cache.GetItemTextPictureName(
                                        Convert.ToInt64(row["PurchaseDocument_Flag_Dimension_ID"])),
                                Number =
                                    businessItemTextService.GetText(Convert.ToInt64(row["PurchaseDocument_ID"]),
                                        ItemCacheFormat.Medium),
                                ReferenceDate = Convert.ToDateTime(row["PurchaseDocument_Date"]),
                                Account =
                                    businessItemTextService.GetText(Convert.ToInt64(row["PurchaseDocument_Account_ID"]),
                                        ItemCacheFormat.Medium),
                                Amount = Convert.ToDecimal(row["PurchasePaymentOrderItem_Amount"]),
                                InvoiceTotal = Convert.ToDecimal(row["PurchaseDocument_AmountTotal"]),
                                CashDiscount = Convert.ToDecimal(row["PurchaseDocument_CashDiscount"]),
                                Currency = businessItemTextService.GetText(Convert.ToInt64(row["PurchaseDocument_Currency_ID"]), ItemCacheFormat.Medium),
                                InstructionDate = Convert.ToDateTime(row["PurchasePaymentOrderItem_InstructionDate"]),
                                PaymentDate = Convert.ToDateTime(row["PurchasePaymentOrderItem_PaymentDate"]),
                                CurrencyRate = Convert.ToDecimal(row["PurchasePaymentOrderItem_CurrencyRate"]),
                                Status =
                                    DataProvider.Portal.Translation.GetTranslationText(
                                        $"PaymentOrderItemStatus_{row["PurchasePaymentOrderItem_Status"]}"),
                                Error = row["PurchasePaymentOrderItem_ErrorMessage"]?.ToString()
                            }
                    },
                    {
                        PaymentOrderTypeEnum.Debtor, row =>
                            new PaymentOrderItemModel
                            {
                                TypePictureName =
                                    DataProvider.Portal.Cache.GetItemTextPictureName(
                                        Convert.ToInt64(row["SalesDocument_BOID"])),
                                PriorityPictureName =
                                    DataProvider.Portal.Cache.GetItemTextPictureName(
                                        Convert.ToInt64(row["SalesDocument_Priority_Dimension_ID"])),
                                FlagPictureName =
                                    DataProvider.Portal.Cache.GetItemTextPictureName(
                                        Convert.ToInt64(row["SalesDocument_Flag_Dimension_ID"])),
                                Number =
                                    businessItemTextService.GetText(Convert.ToInt64(row["SalesDocument_ID"]),
                                        ItemCacheFormat.Medium),
                                ReferenceDate = Convert.ToDateTime(row["SalesDocument_Date"]),
                                Account =
                                    businessItemTextService.GetText(Convert.ToInt64(row["SalesDocument_Account_ID"]),
                                        ItemCacheFormat.Medium),
                                Amount = Convert.ToDecimal(row["SalesPaymentOrderItem_Amount"]),
                                InvoiceTotal = Convert.ToDecimal(row["SalesDocument_AmountTotal"]),
                                Currency = businessItemTextService.GetText(Convert.ToInt64(row["SalesDocument_Currency_ID"]), ItemCacheFormat.Short),
                                InstructionDate = Convert.ToDateTime(row["SalesPaymentOrderItem_InstructionDate"]),
                                PaymentDate = Convert.ToDateTime(row["SalesPaymentOrderItem_PaymentDate"]),
                                CurrencyRate = Convert.ToDecimal(row["SalesPaymentOrderItem_CurrencyRate"]),
                                Status =
                                    DataProvider.Portal.Translation.GetTranslationText(
                                        $"PaymentOrderItemStatus_{row["SalesPaymentOrderItem_Status"]}"),
                                Error = row["SalesPaymentOrderItem_ErrorMessage"]?.ToString()
                            }
                    }
                };
        }

        /// <summary>
        /// The dictionary keys "GeneralSQL" and "ItemsSQLs" are also the keys of the returned
        /// result. A key renamed in the request must therefore be renamed in both lookups below.
        /// </summary>
        protected override async Task<PaymentOrderModel> GetModel()
        {
            var tableRows = await DataProvider.GetTableRowsAsync(
                new Dictionary<string, string> {
                    {"GeneralSQL", GeneralSQL},
                    {"ItemsSQLs", ItemsSQLs[paymentOrderType]}
                });
            // First() throws when no payment order matches the id, so the preview expects the
            // selected id to exist.
            var headerRow = tableRows["GeneralSQL"].First();
            // An order with no items gives an empty row set, so Items becomes an empty list.
            var itemRows = tableRows["ItemsSQLs"];

            // Status is the item text of the order's status dimension id. Items are mapped with
            // the mapper for the same type that picked the items query, so the columns a mapper
            // reads are the ones its query selected.
            var model = new PaymentOrderModel
            {
                Bank = businessItemTextService.GetText(
                        Convert.ToInt64(headerRow["PaymentOrder_BankAccount_ID"]),
                        ItemCacheFormat.Long),
                Caption = headerRow["PaymentOrder_Name"].ToString(),
                Employee = businessItemTextService.GetText(
                    Convert.ToInt64(headerRow["PaymentOrder_Personnel_ID"]),
                    ItemCacheFormat.Medium),
                Status = businessItemTextService.GetText(
                    Convert.ToInt64(headerRow["PaymentOrder_Status_Dimension_ID"]),
                    ItemCacheFormat.Medium),
                Items = itemRows
                    .Select(ItemsSelectFuncs[paymentOrderType])
                    .ToList()
            };
            return model;
        }
    }
}
