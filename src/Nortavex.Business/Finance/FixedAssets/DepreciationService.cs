/*
 * Computes straight-line depreciation for fixed assets and posts any depreciation still due for a
 * period as released single financial documents. LoadFixedAssets reads the asset rows.
 * LoadTransactions turns the released single documents booked against those assets into investment
 * or depreciation transactions. CreateFixedAssetTransactions compares the depreciation due at
 * period end with what has already been booked. CreateTransactions then saves one document for
 * each asset that is short, reporting progress and stopping on cancellation. GetFixedAssetValues
 * uses the same loading path to return valuations without writing anything.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BusinessSuite.Financials.Documents;
using OblaTec.BW2Global;
using Nortavex;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business;
using static Nortavex.Business.Constants.Finance;
using static Nortavex.Business.Constants.Finance.Dimensions;
using static Nortavex.Business.Constants.Sales;
using Nortavex.Diagnostics.Extensions;
using Nortavex.Utils;
using Objects = Nortavex.Business.Constants.Finance.Objects;

namespace Nortavex.Business.Finance.FixedAssets
{
    /// <summary>
    /// Service for calculating depreciation
    /// </summary>
    public class DepreciationService : IDepreciationService
    {
        /// <summary>
        /// Used for SQL reads, item creation, translated captions and the item cache.
        /// </summary>
        private readonly Portal portal;
        private readonly ICurrencyCalculator currencyCalculator;
        private static readonly decimal MinRemainingValueInCompanyCurrency = 1m;

        /// <constructor />
        public DepreciationService(Portal portal)
        {
            this.portal = portal;
            // Resolved from the container rather than passed in. It supplies each company's
            // currency and the accounting rounding rule for that currency.
            this.currencyCalculator = ContainerFactory.GetItem<ICurrencyCalculator>();
        }

        /// <see cref="IDepreciationService.CreateTransactions"/>
        public void CreateTransactions(
            DateTimeInterval period,
            IReadOnlyList<long> fixedAssetIds,
            CancellationToken cancellationToken,
            Action<ProgressEventArgs> progressChange)
        {
            // The period must be closed, and both of its bounds must pass IsDateOnly; otherwise an
            // ArgumentException is thrown before anything is loaded.
            if (period.IsOpen || !period.Start.IsDateOnly() || !period.End.IsDateOnly())
            {
                throw new ArgumentException(nameof(period));
            }
            // The licence is checked before any database read, so an unlicensed client fails
            // without loading assets.
            if (ClientLicenseChecker.Instance.GetMaxModuleCalsByModule(LicenseModuleNumbers.FixedAssetAccounting) == 0)
            {
                throw new LocalizableException("FixedAssetAccountingNotLicensed", "Fixed asset accounting is not licensed");
            }

            var fixedAssets = LoadFixedAssets(fixedAssetIds);
            var transactions = LoadTransactions(fixedAssets);
            // All amounts are computed before anything is saved. A single asset without complete
            // accounting setup makes CreateFixedAssetTransaction throw here, so the whole run
            // stops before any document is written.
            var result = CreateFixedAssetTransactions(period, fixedAssets, transactions);
            // n counts the loaded assets, not the requested ids, so ids with no matching row are
            // not counted. Progress advances for every asset, including those that need no
            // posting.
            int n = fixedAssets.Count();
            int i = 0;
            int created = 0;

            foreach (var fixedAsset in fixedAssets)
            {
                // Cancellation is only checked between assets. Documents that were already saved
                // remain saved, and assets not yet reached are skipped without notice.
                if (cancellationToken.IsCancellationRequested)
                {
                    break;
                }
                if (result.TryGetValue(fixedAsset.Id, out var resultTransaction))
                {
                    SaveTransaction(fixedAsset, resultTransaction);
                    created++;
                }
                // Arguments are evaluated left to right, so ++i has already run when the message
                // is built. The first asset therefore reports "1 / n" with the created count so
                // far.
                progressChange?.Invoke(
                    new ProgressEventArgs(++i, n, $"{i} / {n}, {portal.Translation.GetFieldCurrentCaption("Created")} {created}"));
            }
        }

        /// <see cref="IDepreciationService.GetFixedAssetValues"/>
        public IDictionary<long, FixedAssetValuation> GetFixedAssetValues(IReadOnlyList<long> fixedAssetIds)
        {
            // Uses the same loading path as CreateTransactions but writes nothing, and it neither
            // checks the licence nor requires accounting setup.
            var fixedAssets = LoadFixedAssets(fixedAssetIds);
            var transactions = LoadTransactions(fixedAssets);
            var result = new Dictionary<long, FixedAssetValuation>();
            foreach (var fixedAsset in fixedAssets)
            {
                // DateTime.MaxValue is passed where CreateFixedAssetTransaction passes the period
                // end, so every loaded transaction falls on or before the valuation date.
                result.Add(fixedAsset.Id,
                    new FixedAssetValuation(
                        DateTime.MaxValue,
                        fixedAsset.InputInvestment,
                        fixedAsset.InputRemainingValue,
                        transactions[fixedAsset.Id].ToList()));
            }
            return result;
        }
        private void SaveTransaction(FixedAssetData fixedAsset, FixedAssetTransaction transaction)
        {
            // Posts the depreciation as a released single document linked to the asset through its
            // maintenance object id. It debits the depreciation expense account and credits the
            // value adjustment account, in the company currency, dated at the period end. Because
            // the debit hits the depreciation expense account, a later LoadTransactions reads this
            // document back as depreciation, unless it is flagged as an investment, and a repeated
            // run for the same period then finds nothing more due.
            var singleDocument = (SingleDocument)portal.CreateItem(Nortavex.Business.Constants.Finance.Objects.SingleDocument.Guid, false);

            try
            {
                singleDocument.Properties["FinancialDocument_Company_ID"].Value = fixedAsset.CompanyId;
                singleDocument.Properties["FinancialDocument_CompanySite_ID"].Value = fixedAsset.CompanySiteId;
                singleDocument.Properties["FinancialDocument_Date"].Value = transaction.Date;
                singleDocument.Properties["FinancialDocument_MaintenanceObject_ID"].Value = fixedAsset.Id;
                singleDocument.Properties["Runtime_Credit_FinancialAccount_ID"].Value = fixedAsset.ValueAdjustmentFinancialAccountId;
                singleDocument.Properties["Runtime_Debit_FinancialAccount_ID"].Value = fixedAsset.DepreciationExpenseFinancialAccountId;
                singleDocument.Properties["Runtime_Currency_ID"].Value = transaction.CurrencyId;
                singleDocument.Properties["Runtime_AmountDisplay"].Value = transaction.Amount;
                // The text is the translated "Depreciation" caption followed by the year of the
                // transaction date.
                singleDocument.Properties["FinancialDocument_Text"].Value = $"{portal.Translation.GetFieldCurrentCaption("Depreciation")} {transaction.Date.Year}";
                singleDocument.SaveReleased();
            }
            finally
            {
                // The item is closed in finally, so it is released even when a property assignment
                // or the save throws.
                BusinessItem.CloseItemIfOpen(singleDocument);
            }
        }

        private IDictionary<long, FixedAssetTransaction> CreateFixedAssetTransactions(
            DateTimeInterval period,
            IReadOnlyList<FixedAssetData> fixedAssets,
            ILookup<long, FixedAssetTransaction> existingTransactions)
        {
            // Only assets that need a posting get an entry, so CreateTransactions can use
            // TryGetValue to skip the rest.
            var result = new Dictionary<long, FixedAssetTransaction>();
            foreach (var fixedAsset in fixedAssets)
            {
                // An asset with no booked documents gets an empty sequence from the lookup, and
                // its full due amount is computed.
                var transaction = CreateFixedAssetTransaction(period, fixedAsset, existingTransactions[fixedAsset.Id]);
                if (transaction != null)
                {
                    result.Add(fixedAsset.Id, transaction);
                }
            }
            return result;
        }

        private FixedAssetTransaction CreateFixedAssetTransaction(
            DateTimeInterval period,
            FixedAssetData fixedAsset,
            IEnumerable<FixedAssetTransaction> existingTransactions)
        {
            // Company, site and all three financial accounts must be set, as checked by
            // IsAccountingConfigured. Otherwise this throws a localizable error naming the asset,
            // which aborts the whole calculation.
            if (!fixedAsset.IsAccountingConfigured)
            {
                var msg = new LocalizableMessage(
                    "FixedAssetRequiresCompanyAndFinancialAccount",
                    $"Fixed asset [{{fixedAsset:Medium}}] requires company, company site, value adjustment and depreciation expense financial accounts");
                msg.SetId("fixedAsset", fixedAsset.Id);
                throw new LocalizableException(msg);
            }
            // Amounts are in the company currency, matching the CC input amounts and the AmountCC
            // columns read elsewhere.
            var currencyId = currencyCalculator.GetCompanyCurrency(fixedAsset.CompanyId).Id;
            var fixedAssetValuation = new FixedAssetValuation(
                period.End,
                fixedAsset.InputInvestment,
                fixedAsset.InputRemainingValue,
                existingTransactions.ToList());
            // Without an investment date the valuation gives no start for the straight line, so
            // the asset is skipped without an error.
            if (!fixedAssetValuation.InvestmentDate.HasValue)
            {
                return null;
            }
            // To calculate next depreciation value we need to calculate linear depreciation based on initial investment or value amount.
            // From it the already calculated depreciation amount is subtracted. It may happen not to have any existing transactions on value adjustment
            // for a fixed asset in which cases creates full depreciation amount is created.
            // Input remaining value can have zero amount which needs to be taken in account.
            var linearDepreciation = new LinearDepreciation(
                1m,
                fixedAsset.ServiceLifeYears,
                fixedAssetValuation.InvestmentDate.Value,
                currencyCalculator.GetAccountingAmountRoundingRule(currencyId));
            // The base is the remaining value plus what has already been depreciated up to the
            // valuation date, which rebuilds the depreciable amount. The result is then treated as
            // the total due through the period. Example: a remaining value of 8000 and 2000
            // already booked give a base of 10000. If the calculation returns 3000, a transaction
            // of 1000 is created.
            var depreciationAmount = linearDepreciation.CalculateDepreciationAmount(
                fixedAssetValuation.RemainingValue + fixedAssetValuation.DepreciationAmountOnValuationDate,
                period);
            // Nothing is posted when the amount due does not exceed what is already booked. This
            // covers both "fully up to date" and earlier postings larger than the calculation.
            if (depreciationAmount <= fixedAssetValuation.DepreciationAmountOnValuationDate)
            {
                return null;
            }

            // Only the difference is posted, dated at the period end and marked as depreciation.
            return new FixedAssetTransaction(
                currencyId,
                depreciationAmount - fixedAssetValuation.DepreciationAmountOnValuationDate,
                FixedAssetTransactionType.Depreciation,
                period.End);
        }

        private IReadOnlyList<FixedAssetData> LoadFixedAssets(IEnumerable<long> fixedAssetIds)
        {
            // Returning early avoids building an empty IN () list, which is not valid SQL.
            if (!fixedAssetIds.Any())
            {
                return Array.Empty<FixedAssetData>();
            }
            // The ids are joined into the statement as numbers. Ids with no row are left out, so
            // the result can be shorter than the input.
            var sql = $@"SELECT MaintenanceObject_ID, MaintenanceObject_Company_ID, MaintenanceObject_CompanySite_ID, MaintenanceObject_ServiceLifeYears 
, MaintenanceObject_ValueAdjustment_FinancialAccount_ID, MaintenanceObject_DepreciationExpense_FinancialAccount_ID, MaintenanceObject_BalanceValue_FinancialAccount_ID
, MaintenanceObject_Input_InvestmentAmountCC, MaintenanceObject_Input_InvestmentDate, MaintenanceObject_Input_RemainingValueAmountCC, MaintenanceObject_Input_RemainingValueDate
FROM terpMaintenanceObjects
WHERE MaintenanceObject_ID IN ({string.Join(",", fixedAssetIds)})";

            var table = portal.GetTable(sql);
            // Missing input dates stay null, which in turn makes InputInvestment or
            // InputRemainingValue null.
            return table.GetTableRows().Select(r =>
                new FixedAssetData
                {
                    Id = r.AsInt64("MaintenanceObject_ID"),
                    CompanyId = r.AsInt64("MaintenanceObject_Company_ID"),
                    CompanySiteId = r.AsInt64("MaintenanceObject_CompanySite_ID"),
                    ServiceLifeYears = r.AsInt32("MaintenanceObject_ServiceLifeYears"),
                    DepreciationExpenseFinancialAccountId = r.AsInt64("MaintenanceObject_DepreciationExpense_FinancialAccount_ID"),
                    ValueAdjustmentFinancialAccountId = r.AsInt64("MaintenanceObject_ValueAdjustment_FinancialAccount_ID"),
                    FinancialAccountId = r.AsInt64("MaintenanceObject_BalanceValue_FinancialAccount_ID"),
                    InputInvestmentAmountCC = r.AsDecimal("MaintenanceObject_Input_InvestmentAmountCC"),
                    InputInvestmentDate = r.AsNullableDateTime("MaintenanceObject_Input_InvestmentDate"),
                    InputRemainingValueCC = r.AsDecimal("MaintenanceObject_Input_RemainingValueAmountCC"),
                    InputRemainingValueDate = r.AsNullableDateTime("MaintenanceObject_Input_RemainingValueDate")
                }).ToList();
        }
        private ILookup<long, FixedAssetTransaction> LoadTransactions(IReadOnlyList<FixedAssetData> fixedAssets)
        {
            // Only configured assets are queried. The others get no transactions, and
            // CreateFixedAssetTransaction throws for them anyway.
            fixedAssets = fixedAssets.Where(x => x.IsAccountingConfigured).ToList();
            if (!fixedAssets.Any())
            {
                // The lookup has no groups, and the key selector is never invoked; every indexer
                // call on it returns an empty sequence.
                return Enumerable.Empty<FixedAssetTransaction>().ToLookup(x => 0L);
            }
            // Selects released, non-provisional single documents of these assets. Each one is
            // joined to its debit and its credit accounting-entry item, and the LEFT JOINs keep a
            // document even when one side is missing. A document with two debit items, or two
            // credit items, yields several rows, which the next check detects.
            var sql = $@"SELECT FinancialDocument_Number, FinancialDocument_Company_ID, FinancialDocument_CompanySite_ID, FinancialDocument_Date
, FinancialDocument_MaintenanceObject_ID, FinancialDocument_Investment
, tDebitItem.FinancialDocumentItem_AmountCC AS Debit_FinancialDocumentItem_AmountCC, tDebitItem.FinancialDocumentItem_FinancialAccount_ID AS Debit_FinancialDocumentItem_FinancialAccount_ID
, tCreditItem.FinancialDocumentItem_AmountCC AS Credit_FinancialDocumentItem_AmountCC, tCreditItem.FinancialDocumentItem_FinancialAccount_ID AS Credit_FinancialDocumentItem_FinancialAccount_ID
FROM terpFinancialDocuments
LEFT JOIN terpFinancialDocumentsItems tDebitItem ON 
  tDebitItem.FinancialDocumentItem_FinancialDocument_ID = FinancialDocument_ID
  AND tDebitItem.FinancialDocumentItem_AccountingSide_Dimension_ID = {AccountingSideDebit.Id}
  AND tDebitItem.FinancialDocumentItem_BOID = {Objects.AccountingEntry.Id}
LEFT JOIN terpFinancialDocumentsItems tCreditItem ON 
  tCreditItem .FinancialDocumentItem_FinancialDocument_ID = FinancialDocument_ID
  AND tCreditItem .FinancialDocumentItem_AccountingSide_Dimension_ID = {AccountingSideCredit.Id}
  AND tCreditItem.FinancialDocumentItem_BOID = {Objects.AccountingEntry.Id}
WHERE FinancialDocument_Status_Dimension_ID = {FinancialDocumentStatusReleased.Id}
AND FinancialDocument_Provisional = 0
AND FinancialDocument_BOID = {Objects.SingleDocument.Id}
AND FinancialDocument_MaintenanceObject_ID IN ({string.Join(",", fixedAssets.Select(x => x.Id))})";

            // Each row becomes a tuple. The credit columns and the investment flag are nested
            // under CreditRest.
            var raw = portal.GetTable(sql).GetTableRows().Select(r =>
                (
                    FinancialDocumentNumber: r.AsInt32("FinancialDocument_Number"),
                    Date: r.AsDateTime("FinancialDocument_Date"),
                    CompanyId: r.AsInt64("FinancialDocument_Company_ID"),
                    CompanySiteId: r.AsInt64("FinancialDocument_CompanySite_ID"),
                    MaintenanceObjectId: r.AsInt64("FinancialDocument_MaintenanceObject_ID"),
                    DebitAmount: r.AsDecimal("Debit_FinancialDocumentItem_AmountCC"),
                    DebitFinancialAccountId: r.AsDecimal("Debit_FinancialDocumentItem_FinancialAccount_ID"),
                    CreditRest: (
                        CreditAmount: r.AsDecimal("Credit_FinancialDocumentItem_AmountCC"),
                        CreditFinancialAccountId: r.AsDecimal("Credit_FinancialDocumentItem_FinancialAccount_ID"),
                        IsInvestment: r.AsBoolean("FinancialDocument_Investment")))).ToList();
            // A document number that appears in more than one row means the joins multiplied rows.
            // Example: two debit items and one credit item give two rows with the same number. The
            // load then fails and lists the affected numbers.
            var invalidDocumentNumbers = raw.GroupBy(x => x.FinancialDocumentNumber).Where(g => g.Count() > 1).Select(y => y.Key).ToList();
            if (invalidDocumentNumbers.Any())
            {
                throw new InvalidOperationException($"[{invalidDocumentNumbers.Count}] financial documents have inconsistent debit-credit items: {string.Join(",", invalidDocumentNumbers)}");
            }
            // Every MaintenanceObjectId in the rows is one of these asset ids because of the query
            // filter, so the indexer below finds it.
            var fixedAssetDictionary = fixedAssets.ToDictionary(x => x.Id);
            return raw.Select(x =>
            {
                var fixedAsset = fixedAssetDictionary[x.MaintenanceObjectId];
                // A document booked to a different company or site than its asset makes the whole
                // load fail.
                if (fixedAsset.CompanyId != x.CompanyId
                    || fixedAsset.CompanySiteId != x.CompanySiteId)
                {
                    throw new InvalidOperationException($"Financial document {x.FinancialDocumentNumber} has company / site {x.CompanyId} / {x.CompanySiteId} different from the fixed asset {fixedAsset.CompanyId} / {fixedAsset.CompanySiteId}");
                }
                FixedAssetTransaction transaction = null;
                // For an investment document, the amount comes from whichever side hits the
                // asset's balance value account. The debit side is checked first.
                if (x.CreditRest.IsInvestment)
                {
                    if (x.DebitFinancialAccountId == fixedAsset.FinancialAccountId)
                    {
                        transaction = new FixedAssetTransaction(
                            currencyCalculator.GetCompanyCurrency(x.CompanyId).Id,
                            x.DebitAmount,
                            FixedAssetTransactionType.Investment,
                            x.Date);
                    }
                    else if (x.CreditRest.CreditFinancialAccountId == fixedAsset.FinancialAccountId)
                    {
                        transaction = new FixedAssetTransaction(
                            currencyCalculator.GetCompanyCurrency(x.CompanyId).Id,
                            x.CreditRest.CreditAmount,
                            FixedAssetTransactionType.Investment,
                            x.Date);
                    }
                    else
                    {
                        // An investment document that touches neither side of the asset account is
                        // logged as a warning and yields no transaction.
                        ts.Warning1(
                            $"Investment financial document {x.FinancialDocumentNumber} has invalid financial accounts. Either credit or debit financial account should be the asset account {portal.Cache.GetItemTextShort(fixedAsset.FinancialAccountId)}");
                    }
                }
                else
                {
                    // A non-investment document counts as depreciation if it debits the
                    // depreciation expense account or credits the asset's balance value account.
                    // Any other document is ignored without a warning.
                    if (x.DebitFinancialAccountId == fixedAsset.DepreciationExpenseFinancialAccountId)
                    {
                        transaction = new FixedAssetTransaction(
                             currencyCalculator.GetCompanyCurrency(x.CompanyId).Id,
                             x.DebitAmount,
                             FixedAssetTransactionType.Depreciation,
                             x.Date);
                    }
                    else if (x.CreditRest.CreditFinancialAccountId == fixedAsset.FinancialAccountId)
                    {
                        transaction = new FixedAssetTransaction(
                            currencyCalculator.GetCompanyCurrency(x.CompanyId).Id,
                            x.CreditRest.CreditAmount,
                            FixedAssetTransactionType.Depreciation,
                            x.Date);
                    }
                }
                // Null transactions are filtered out after this, so the lookup holds only
                // documents that were recognised.
                return
                (
                    x.MaintenanceObjectId,
                    transaction
                );
            }).Where(x => x.transaction != null).ToLookup(x => x.MaintenanceObjectId, x => x.transaction);
        }

        /// <summary>
        /// Receives the warning for investment documents with unexpected accounts.
        /// </summary>
        private static readonly TraceSource ts = new TraceSource("Business.Financials.GeneralLedger");

        /// <summary>
        /// One asset row, as read by LoadFixedAssets.
        /// </summary>
        private class FixedAssetData
        {
            public long Id { get; set; }
            public long CompanyId { get; set; }
            public long CompanySiteId { get; set; }
            public long ValueAdjustmentFinancialAccountId { get; set; }
            public long DepreciationExpenseFinancialAccountId { get; set; }
            /// <summary>
            /// The asset's balance value account, used to recognise investment documents and
            /// credit-side depreciation.
            /// </summary>
            public long FinancialAccountId { get; set; }
            public int ServiceLifeYears { get; set; }
            public decimal InputInvestmentAmountCC { get; set; }
            public DateTime? InputInvestmentDate { get; set; }
            public decimal InputRemainingValueCC { get; set; }
            public DateTime? InputRemainingValueDate { get; set; }

            /// <summary>
            /// An input amount counts only when its date is set. An amount without a date gives
            /// null, whatever its value.
            /// </summary>
            public InputAmount InputInvestment => InputInvestmentDate.HasValue ? new InputAmount(InputInvestmentAmountCC, InputInvestmentDate.Value) : null;
            public InputAmount InputRemainingValue => InputRemainingValueDate.HasValue ? new InputAmount(InputRemainingValueCC, InputRemainingValueDate.Value) : null;
            /// <summary>
            /// All five ids must be non-zero. ServiceLifeYears is not part of this check.
            /// </summary>
            public bool IsAccountingConfigured => CompanyId != 0 && CompanySiteId != 0 && ValueAdjustmentFinancialAccountId != 0 && DepreciationExpenseFinancialAccountId != 0
                && FinancialAccountId != 0;
        }
    }
}
