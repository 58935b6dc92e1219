/*
 * Builds a grid preview of one financial statement and its items, and handles double-clicks on
 * items by opening a linked document or running the item's wizard. GetModel runs the header query
 * and the item query together, then collects the referenced IDs so item texts are fetched in two
 * batched calls. It builds the model and the item models off the calling thread. Subclasses fill
 * their extra fields through InitModel and InitItemModel, which run after the shared fields are
 * set. The grid layout is restored when the control is created and saved under the same key, which
 * is specific to the previewer and the preview.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Preview;
using Nortavex.Previews.Models;
using Nortavex.Previews.Previewer;
using Nortavex.Utils;
using OblaTec.BW2Browser;
using static OblaTec.BW2Browser.BusinessObjects.BusinessItem;
using OblaTec.BusinessSuite.Financials.FinancialStatements;

namespace Nortavex.Business.Preview.Finance
{
    public abstract class FinancialStatementPreviewerBase<TItem, TModel, TControl> : 
        PreviewerBase<TModel, TControl, ViewCustomInfo>
        where TItem : FinancialStatementItemModel, new()
        where TModel : FinancialStatementModel<TItem>, new()
        where TControl: LayoutGridControlBase<TItem, LayoutGridOptions<TItem>, TModel>, new()
    {
		/// <summary>
		/// Maps the property name of a grid column to the item ID that a double-click on that
		/// column opens; a column not listed here opens nothing.
		/// </summary>
		private readonly IDictionary<string, Func<TItem, long>> DocumentIds = new Dictionary<string, Func<TItem, long>>
        {
		    { "CreditorDocument", i => i.CreditorDocumentId},
            { "DebtorDocument", i => i.DebtorDocumentId},
            { "FinancialDocument", i => i.FinancialDocumentId},
            { "FinancialStatement", i => i.FinancialStatementId }
        };

        private const string GeneralSQL =
@"
SELECT 
	FinancialStatement_MessageId,
	FinancialStatement_Date,
	FinancialStatement_Status,
	FinancialStatement_BankAccount_ID,
    FinancialStatement_OpeningBalance,
    FinancialStatement_ClosingBalance
FROM terpFinancialStatements
WHERE FinancialStatement_ID = @selectedItemId";

        /// <summary>
        /// Format slot {0} takes the object ID of the purchase invoice and {1} that of the sales
        /// invoice. BankTransactionCode is the transaction code up to its first space; the appended
        /// space guarantees CHARINDEX finds one, so 'NTRF 123' and 'NTRF' both give 'NTRF'. For a
        /// linked purchase or sales document, each subquery takes the item's related document,
        /// finds every invoice with the same DebtorRelationGuid, and keeps only the one with the
        /// highest ID for that item.
        /// </summary>
        private const string ItemsSQL =
@"
DECLARE @PurchaseDocument_BOID INT = {0};
DECLARE @SalesDocument_BOID INT = {1};

SELECT 
	FinancialStatementItem_NodeOrder,
    FinancialStatementItem_ID,
	FinancialStatementItem_Currency_ID,
	FinancialStatementItem_Transaction_Currency_ID,
	FinancialStatementItem_Transaction_CurrencyRate,
	FinancialStatementItem_BookingDate,
	FinancialStatementItem_ValueDate,
	FinancialStatementItem_TransactionCode,
	FinancialStatementItem_Status,
	FinancialStatementItem_ErrorMessage,
    FinancialStatementItem_Related_FinancialStatement_ID,
    SUBSTRING(FinancialStatementItem_TransactionCode,1,(CHARINDEX(' ',FinancialStatementItem_TransactionCode + ' ')-1)) AS FinancialStatementItem_BankTransactionCode,
	fp.PurchaseDocument_ID AS FinancialStatementItem_PurchaseDocument_ID,
	sp.SalesDocument_ID AS FinancialStatementItem_SalesDocument_ID,
	(
		SELECT TOP 1 FinancialStatementItemRelation_FinancialDocument_ID 
		From terpFinancialStatementsItemsRelations 
		WHERE FinancialStatementItemRelation_FinancialStatementItem_ID = FinancialStatementItem_ID
	) AS FinancialStatementItem_FinancialDocument_ID, 
	ISNULL(NULLIF(FinancialStatementItem_CreditDebitType, 1) + FinancialStatementItem_Amount, 0) AS FinancialStatementItem_CreditAmount,
	ISNULL(NULLIF(FinancialStatementItem_CreditDebitType, 0) * FinancialStatementItem_Amount, 0) AS FinancialStatementItem_DebitAmount,
	FinancialStatementItem_AdditionalInfo,
	FinancialStatementItem_CounterpartyName
FROM terpFinancialStatementsItems
LEFT JOIN (
	SELECT 
		FinancialStatementItemRelation_FinancialStatementItem_ID,
		sd.SalesDocument_ID as SalesDocument_ID,
		MAX(sd.SalesDocument_ID) OVER(PARTITION BY FinancialStatementItemRelation_FinancialStatementItem_ID) AS MaxSalesDocument_ID
	from terpFinancialStatementsItemsRelations 
	join terpSalesDocuments sdl ON 
		sdl.SalesDocument_ID = FinancialStatementItemRelation_SalesDocument_ID 
	join terpSalesDocuments sd on 
		sd.SalesDocument_DebtorRelationGuid = sdl.SalesDocument_DebtorRelationGuid and
		sd.SalesDocument_BOID = @SalesDocument_BOID
	) sp ON 
		sp.FinancialStatementItemRelation_FinancialStatementItem_ID = FinancialStatementItem_ID AND
		sp.SalesDocument_ID = sp.MaxSalesDocument_ID
LEFT JOIN (
	SELECT 
		FinancialStatementItemRelation_FinancialStatementItem_ID,
		pd.PurchaseDocument_ID as PurchaseDocument_ID,
		MAX(pd.PurchaseDocument_ID) OVER(PARTITION BY FinancialStatementItemRelation_FinancialStatementItem_ID) AS MaxPurchaseDocument_ID
	from terpFinancialStatementsItemsRelations 
	join terpPurchaseDocuments pdl ON 
		pdl.PurchaseDocument_ID = FinancialStatementItemRelation_PurchaseDocument_ID 
	join terpPurchaseDocuments pd on 
		pd.PurchaseDocument_DebtorRelationGuid = pdl.PurchaseDocument_DebtorRelationGuid and
		pd.PurchaseDocument_BOID = @PurchaseDocument_BOID
	) fp ON 
		fp.FinancialStatementItemRelation_FinancialStatementItem_ID = FinancialStatementItem_ID AND
		fp.PurchaseDocument_ID = fp.MaxPurchaseDocument_ID
WHERE FinancialStatementItem_FinancialStatement_ID = @selectedItemId";

		private IBusinessItemTextService businessItemTextService;

        public FinancialStatementPreviewerBase(IBusinessItemTextService businessItemTextService)
        {
            this.businessItemTextService = businessItemTextService;
        }

        public override void OnSaveLayout()
        {
            base.OnSaveLayout();
            // Without a view control there is no grid layout to write.
            if (ViewControl == null)
            {
                return;
            }

            // Uses the same key that CreateViewControl loads from, so the saved layout is restored
            // the next time the control is built.
            DataProvider.UserSettings.SaveUserSetting(UserGridSettingsKey,
                s => ViewControl.SaveGridLayoutToStream(s));
        }

        protected override async Task<TModel> GetModel()
        {
            // Only the items query needs formatting; GeneralSQL is sent unchanged.
            var sql = String.Format(ItemsSQL,
                Constants.Purchase.Objects.Invoice.Id,
                Constants.Sales.Objects.Invoice.Id);
            // Both queries go out in one call, and their rows are read back under these same
            // names.
            var rows = await DataProvider.GetTableRowsAsync(new Dictionary<string, string>
            {
                {"GeneralSQL", GeneralSQL},
                {"ItemsSQL", sql}
            });
            // First throws when there is no header row, so a missing statement stops the model
            // build here.
            var generalRow = rows["GeneralSQL"].First();
            var itemRows = rows["ItemsSQL"];

            // Four document IDs per item plus the bank account ID are combined into one list for a
            // single medium-text lookup; duplicates are not removed first.
            var itemIdsFromRows = itemRows.SelectMany(s => new []
            {
                Convert.ToInt64(s["FinancialStatementItem_PurchaseDocument_ID"]),
                Convert.ToInt64(s["FinancialStatementItem_SalesDocument_ID"]),
                Convert.ToInt64(s["FinancialStatementItem_FinancialDocument_ID"]),
                Convert.ToInt64(s["FinancialStatementItem_Related_FinancialStatement_ID"])
            }).Append(Convert.ToInt64(generalRow["FinancialStatement_BankAccount_ID"])).ToList();
            var itemMediumTexts = businessItemTextService.GetItemsText(
                itemIdsFromRows, ItemCacheFormat.Medium);

            // Currency IDs are looked up separately because they are shown in the short format.
            var itemIdsFromSubRows = itemRows.SelectMany(s => new []
            {
                Convert.ToInt64(s["FinancialStatementItem_Currency_ID"]),
                Convert.ToInt64(s["FinancialStatementItem_Transaction_Currency_ID"])
            }).ToList();
            var itemShortTexts = businessItemTextService.GetItemsText(
                itemIdsFromSubRows, ItemCacheFormat.Short);

            // The texts are already fetched, so only the conversions and translation lookups run
            // on the pool thread.
            return await Task.Run(() =>
            {
                var model = new TModel
                {
                    MessageId = generalRow["FinancialStatement_MessageId"]?.ToString(),
                    Date = Convert.ToDateTime(generalRow["FinancialStatement_Date"]),
                    Bank = GetItemText(Convert.ToInt64(generalRow["FinancialStatement_BankAccount_ID"]), itemMediumTexts),
                    Items = CreateItems(itemRows, itemMediumTexts, itemShortTexts)
                };
                // InitModel runs last, so a subclass sees MessageId, Date, Bank and Items already
                // set.
                InitModel(model, generalRow);
                return model;
            });
        }

        protected abstract void InitModel(TModel model, ITableRow row);
        
        private List<TItem> CreateItems(IEnumerable<ITableRow> itemRows, 
            IDictionary<long, string> itemMediumTexts,
            IDictionary<long, string> itemShortTexts)
        {
            // Each row gets the shared fields first and the subclass's fields second.
            return itemRows
                .Select(row =>
                {
                    var newItem = CreateItem(row, itemMediumTexts, itemShortTexts);
                    InitItemModel(newItem, row);

                    return newItem;
                })
                .OrderBy(i => i.Pos)
                .ToList();
        }

        private TItem CreateItem(ITableRow itemRow, 
            IDictionary<long, string> itemMediumTexts,
            IDictionary<long, string> itemShortTexts)
        {
            var newItem = new TItem();
            newItem.Pos = Convert.ToInt32(itemRow["FinancialStatementItem_NodeOrder"]);
            newItem.FinancialStatementItemId = Convert.ToInt64(itemRow["FinancialStatementItem_ID"]);
            newItem.FinancialAccountCurrency = GetItemText(Convert.ToInt64(itemRow["FinancialStatementItem_Currency_ID"]), itemShortTexts);
            newItem.Currency = GetItemText(Convert.ToInt64(itemRow["FinancialStatementItem_Transaction_Currency_ID"]), itemShortTexts);
            newItem.Rate = Convert.ToDecimal(itemRow["FinancialStatementItem_Transaction_CurrencyRate"]);
            newItem.Date = Convert.ToDateTime(itemRow["FinancialStatementItem_BookingDate"]);
            newItem.ValueDate = Convert.ToDateTime(itemRow["FinancialStatementItem_ValueDate"]);
            newItem.Code = itemRow["FinancialStatementItem_TransactionCode"]?.ToString();
            // Translation keys are built from raw values, e.g. bank code NTRF gives
            // BankTransactionCode_NTRF and item status 1 gives FinancialStatementItemStatus_1.
            newItem.BankTransactionCode = DataProvider.Portal.Translation.GetTranslationText(
                $"BankTransactionCode_{itemRow["FinancialStatementItem_BankTransactionCode"]}");
            newItem.Status = DataProvider.Portal.Translation.GetTranslationText(
                $"FinancialStatementItemStatus_{itemRow["FinancialStatementItem_Status"]}");
            // The numeric status is kept next to the translated one because OnDoubleClickItem
            // decides by the number.
            newItem.StatusNumber = Convert.ToInt32(itemRow["FinancialStatementItem_Status"]);
            newItem.Error = itemRow["FinancialStatementItem_ErrorMessage"]?.ToString();
            // Each link keeps its display text and its ID; OpenLinkedDocument reads the ID through
            // DocumentIds.
            newItem.CreditorDocument = GetItemText(Convert.ToInt64(itemRow["FinancialStatementItem_PurchaseDocument_ID"]), itemMediumTexts);
            newItem.CreditorDocumentId = Convert.ToInt64(itemRow["FinancialStatementItem_PurchaseDocument_ID"]);
            newItem.DebtorDocument = GetItemText(Convert.ToInt64(itemRow["FinancialStatementItem_SalesDocument_ID"]), itemMediumTexts);
            newItem.DebtorDocumentId = Convert.ToInt64(itemRow["FinancialStatementItem_SalesDocument_ID"]);
            newItem.FinancialDocument = GetItemText(Convert.ToInt64(itemRow["FinancialStatementItem_FinancialDocument_ID"]), itemMediumTexts);
            newItem.FinancialDocumentId = Convert.ToInt64(itemRow["FinancialStatementItem_FinancialDocument_ID"]);
            newItem.FinancialStatement = GetItemText(Convert.ToInt64(itemRow["FinancialStatementItem_Related_FinancialStatement_ID"]), itemMediumTexts);
            newItem.FinancialStatementId = Convert.ToInt64(itemRow["FinancialStatementItem_Related_FinancialStatement_ID"]);
            newItem.Debit = Convert.ToDecimal(itemRow["FinancialStatementItem_DebitAmount"]);
            newItem.Credit = Convert.ToDecimal(itemRow["FinancialStatementItem_CreditAmount"]);
            newItem.CounterParty = itemRow["FinancialStatementItem_CounterpartyName"]?.ToString();
            return newItem;
        }

        private static string GetItemText(long id, IDictionary<long, string> itemTexts)
        {
            // An ID of 0 means no linked item and gives an empty text; an ID missing from the
            // looked-up texts also gives an empty text.
            if (id == 0L)
            {
                return string.Empty;
            }

            if (itemTexts.TryGetValue(id, out var res))
            {
                return res;
            }
            return string.Empty;
        }

        protected override TControl CreateViewControl(Color backColor)
        {
            var result = new TControl();
            // The options are set before the saved layout is restored onto the grid.
            result.Init(new LayoutGridOptions<TItem>
            {
                BackColor = backColor,
                Translation = DataProvider.Portal.Translation,
                Skin = DataProvider.Host.Skin,
                OnDoubleClickItem = OnDoubleClickItem
            });

            // The layout saved under UserGridSettingsKey is applied to the new grid; OnSaveLayout
            // writes to the same key.
            DataProvider.UserSettings.LoadUserSetting(UserGridSettingsKey, 
                s => result.RestoreGridLayoutFromStream(s), s => s.GetStream());

            return result;
        }

        protected abstract void InitItemModel(TItem item, ITableRow row);

        /// <summary>
        /// GetType() returns the concrete previewer, so AccountStatementPreviewer with a preview
        /// named Bank uses AccountStatementPreviewer_Bank_Grid, which keeps layouts apart per
        /// previewer and per preview.
        /// </summary>
        private string UserGridSettingsKey => $"{GetType().Name}_{Preview.Name}_Grid";
        
	    /// <summary>
	    /// A linked line opens the item linked by the clicked column, an open line starts the line's
	    /// wizard, and any other status does nothing.
	    /// </summary>
	    private void OnDoubleClickItem(TItem item, string propertyName)
        {
            // propertyName is the clicked column, passed on so OpenLinkedDocument can pick which
            // linked ID to open.
            if (item.StatusNumber == (int)Business.Finance.Processing.FinancialStatementItemStatus.Linked)
            {
                OpenLinkedDocument(item, propertyName);
            }
            if (item.StatusNumber == (int)Business.Finance.Processing.FinancialStatementItemStatus.Open)
            {
                RunWizard(item);
            }
        }

        private void OpenLinkedDocument(TItem item, string propertyName)
        {
            // A double-click on a column with no entry in DocumentIds does nothing.
            if (!DocumentIds.TryGetValue(propertyName, out var idFunc))
            {
                return;
            }

            var id = idFunc(item);
            // An ID of 0 means the line has no link of that kind, so nothing opens.
            if (id == 0L)
            {
                return;
            }
            DataProvider.Portal.OpenItem(id, OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.Normal).Show();
        }

        private void RunWizard(TItem item)
        {
            // The statement item is opened as a business item so that its own wizard can run; the
            // cast throws InvalidCastException if the opened item is not a FinancialStatementItem.
            var financialStatementItem = (FinancialStatementItem)DataProvider.Portal.OpenItem(item.FinancialStatementItemId,
                OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.Normal);
            try
            {
                financialStatementItem.RunWizard();
            }
            finally
            {
                // Closing the item in finally means it does not stay open when the wizard throws.
                OblaTec.BW2Browser.BusinessObjects.BusinessItem.CloseItemIfOpen(financialStatementItem);
            }
        }
    }
}
