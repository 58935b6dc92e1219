/*
 * Checks foreign-currency bank, creditor and debtor accounts: each foreign balance, converted at
 * the rate of the latest released exchange-rate-difference document in the period, must equal the
 * booked company-currency balance. LoadData runs two queries in one call. The first gives
 * per-account sums of released postings in both currencies; the second gives the posting rates of
 * the last such document per currency. ExecuteStep converts each foreign balance with
 * ICurrencyCalculator and compares it with the stored company-currency sum. It also records every
 * account in a detail table together with the rate implied by its balances. A currency without a
 * rate stops the check at once, and mismatches produce an error whose drill-down shows the detail
 * table in a grid item.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Microsoft.VisualBasic;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business;
using static Nortavex.Business.Constants.Finance.Objects;
using Nortavex.Business.Finance.GeneralLedger;
using Nortavex.Common;

namespace Nortavex.Business.Finance.GeneralLedgerValidation
{
    public class ExchangeRateBalanceValidator : IGeneralLedgerValidationStep
    {
        private readonly Portal portal;
        private readonly ICurrencyCalculator currencyCalculator;

        public ExchangeRateBalanceValidator(Portal portal)
        {
            this.portal = portal;
            // The calculator is taken from the container, not passed in; it supplies the company
            // currency, the conversion and each currency's Basis factor.
            currencyCalculator = ContainerFactory.GetItem<ICurrencyCalculator>();
        }

        /// <summary>
        /// Key the wizard uses to match grid rows and store results; it must differ from every
        /// other step's Id.
        /// </summary>
        public long Id => 6L;

        public string StepCaptionTranslationKey => "ExchangeRateBalanceValidatorStepKey";

        public string DescriptionTranslationKey => "ExchangeRateBalanceValidator";

        public GeneralLedgerValidationStepResult ExecuteStep(long companyId, long chartOfAccountsId, DateTime start,
            DateTime end, BusinessItem parentBI)
        {
            // tbSaldos holds one row per account passing the LoadData filters;
            // postingExchangeRates maps a currency ID to the rate from the latest
            // exchange-rate-difference document.
            var (tbSaldos, postingExchangeRates) = LoadData(companyId, chartOfAccountsId, start, end);

            var companyCurrencyId = currencyCalculator.GetCompanyCurrency(companyId).Id;
            List<long> erroredCurrencies = new List<long>();
            Table detailTB = CreateDetailTable();
            foreach (var saldoRow in tbSaldos.GetTableRows())
            {
                var currencyId = saldoRow.AsInt64("FinancialAccount_Currency_ID");
                var saldo = saldoRow.AsDecimal("FinancialAccount_Saldo");
                var saldoBC = saldoRow.AsDecimal("FinancialAccount_Saldo_BC");
                // The first account whose currency has no rate ends the step with an error and no
                // drill-down; detail rows built so far are dropped.
                if (!postingExchangeRates.TryGetValue(currencyId, out decimal postingExchangeRate))
                {
                    return new GeneralLedgerValidationStepResult
                    {
                        Message =
                            LocalizableMessageTranslator
                                .Translate(GetMissingExchangeRateMessage(currencyId)),
                        Status = GeneralLedgerValidationStepStatus.Error
                    };
                }

                // Converts the foreign balance into company currency at the posted rate; saldoBC
                // is the sum actually booked in company currency.
                var localCurrencyExchangeRate =
                    currencyCalculator.ChangeUsingRate(saldo, currencyId, companyCurrencyId, postingExchangeRate);
                // Decimal comparison is exact, so any difference counts. If conversion yields
                // 1100.00 and the booked sum is 1099.99, the currency is marked.
                if (localCurrencyExchangeRate != saldoBC)
                {
                    // One entry per mismatching account, so a currency shared by two such accounts
                    // is named twice in the message.
                    erroredCurrencies.Add(currencyId);
                }

                // Every account gets a detail row, matching or not, so the drill-down lists
                // matching accounts next to mismatching ones.
                detailTB.Rows.Add();
                // RowCount - 1 addresses the row appended just above.
                detailTB.SetValue(detailTB.RowCount - 1, "FinancialAccount_Code",
                    saldoRow.AsInt64("FinancialAccount_Code"));
                detailTB.SetValue(detailTB.RowCount - 1, "FinancialAccount_ID",
                    saldoRow.AsInt64("FinancialAccountStructure_FinancialAccount_ID"));
                detailTB.SetValue(detailTB.RowCount - 1, "FinancialAccount_Currency_ID", currencyId);
                detailTB.SetValue(detailTB.RowCount - 1, "FinancialAccount_Saldo", saldo);
                detailTB.SetValue(detailTB.RowCount - 1, "FinancialAccount_Saldo_BC", saldoBC);
                detailTB.SetValue(detailTB.RowCount - 1, "FinancialDocumentItem_CurrencyExchangeRate",
                    postingExchangeRate);
                // The arguments go in as saldoBC, then saldo, so the helper divides the
                // company-currency sum by the foreign sum.
                detailTB.SetValue(detailTB.RowCount - 1, "FinancialAccount_CalculatedExchangeRate",
                    GetCalculatedExchangeRate(saldoBC, saldo, currencyId));
            }

            // Reached only when every currency had a rate; the lambda captures detailTB and shows
            // it only when invoked.
            if (erroredCurrencies.Any())
            {
                return new GeneralLedgerValidationStepResult
                {
                    Message = LocalizableMessageTranslator.Translate(GetErrorMessage(erroredCurrencies)),
                    Status = GeneralLedgerValidationStepStatus.Error,
                    ShowDetails = () => ShowDetails(detailTB, parentBI)
                };
            }

            return new GeneralLedgerValidationStepResult
            {
                Message = LocalizableMessageTranslator.Translate(GetSuccessMessage()),
                Status = GeneralLedgerValidationStepStatus.Ok
            };
        }

        /// <summary>
        /// SetValue in ExecuteStep addresses columns by these names, so a renamed column here must
        /// be renamed there as well.
        /// </summary>
        private Table CreateDetailTable()
        {
            var tb = new Table();
            tb.Columns.Add("FinancialAccount_Code", DataTypeEnum.tString);
            tb.Columns.Add("FinancialAccount_ID", DataTypeEnum.tString);
            tb.Columns.Add("FinancialAccount_Currency_ID", DataTypeEnum.tString);
            tb.Columns.Add("FinancialAccount_Saldo", DataTypeEnum.tDecimal);
            tb.Columns.Add("FinancialAccount_Saldo_BC", DataTypeEnum.tDecimal);
            tb.Columns.Add("FinancialDocumentItem_CurrencyExchangeRate", DataTypeEnum.tDecimal);
            tb.Columns.Add("FinancialAccount_CalculatedExchangeRate", DataTypeEnum.tDecimal);

            return tb;
        }

        /// <summary>
        /// Creates the grid item for exchange-rate balance results under the wizard's item, gives
        /// it the detail table, then shows it.
        /// </summary>
        private void ShowDetails(Table detailTable, BusinessItem parentBI)
        {
            var bi = parentBI
                .CreateTypedItem<ValidationResultGridView>(ExchangeRateOfFinancialAccountBalancesResult.Guid);
            bi.Details = detailTable;
            bi.Show();
        }

        private LocalizableMessage GetSuccessMessage()
        {
            var defaultMessage = "The exchange rates correspond to the rates in the exchange rate difference document.";
            return new LocalizableMessage("SuccessExchangeRateBalanceValidation", defaultMessage);
        }

        private LocalizableMessage GetErrorMessage(IEnumerable<long> currencyIds)
        {
            var defaultMessage =
                "The exchange rates do not correspond to the rates in the exchange rate difference document: [{currencies}]";
            var message = new LocalizableMessage("ErrorExchangeRateBalanceValidation", defaultMessage);
            // Each currency ID is turned into its short text from the portal cache, and the texts
            // are joined with commas into the {currencies} placeholder.
            message.SetString("currencies", string.Join(", ", currencyIds.Select(x => portal.Cache.GetItemTextShort(x))));
            return message;
        }

        private LocalizableMessage GetMissingExchangeRateMessage(long currencyId)
        {
            var defaultMessage =
                "The exchange rate difference document is missing for currency [{currencyId:short}].";
            var message = new LocalizableMessage("ErrorExchangeRateBalanceValidationNoRate", defaultMessage);
            // The raw ID is passed under the name the {currencyId:short} placeholder refers to.
            message.SetId("currencyId", currencyId);
            return message;
        }

        private (Table balances, Dictionary<long, decimal> postingExchangeRates) LoadData(long companyId,
            long chartOfAccountsId, DateTime start, DateTime end)
        {
            // The end bound is the day after end and is used with a strict < below, so postings
            // anywhere on the end day are included: end day D gives < D+1.
            var sqlStart = BusinessProperty.GetTimeStamp(start, DateFormat.GeneralDate);
            var sqlEnd = BusinessProperty.GetTimeStamp(end.AddDays(1), DateFormat.GeneralDate);
            // Both queries exclude this currency, so only foreign-currency accounts and rates take
            // part.
            var companyCurrencyId = currencyCalculator.GetCompanyCurrency(companyId).Id;
            // Konten
            string sqlSaldo = $@"SELECT 
FinancialAccountStructure_BOID,
FinancialAccount_Code,
di.FinancialAccount_Saldo,
di.FinancialAccount_Saldo_BC,
FinancialAccountStructure_ID,
FinancialAccountStructure_NodeOrder,
FinancialAccountStructure_Parent_FinancialAccountStructure_ID, 
FinancialAccountStructure_FinancialAccount_ID, 
FinancialAccountStructure_Type_Dimension_ID, 
FinancialAccount_Type_Dimension_ID, 
FinancialAccount_Currency_ID
FROM terpFinancialAccountsStructures LEFT OUTER JOIN terpFinancialAccounts ON FinancialAccountStructure_FinancialAccount_ID=FinancialAccount_ID 
LEFT JOIN (
    SELECT FinancialDocumentItem_FinancialAccount_ID, 
    SUM(FinancialDocumentItem_AmountFAC) As FinancialAccount_Saldo,
    SUM(FinancialDocumentItem_AmountCC) As FinancialAccount_Saldo_BC
    FROM terpFinancialDocumentsItems
    INNER JOIN terpFinancialDocuments ON FinancialDocumentItem_FinancialDocument_ID = FinancialDocument_ID
    WHERE FinancialDocument_Date >= {sqlStart}
    AND FinancialDocument_Date < {sqlEnd}
    AND FinancialDocument_Company_ID = {companyId}
    AND FinancialDocument_Status_Dimension_ID={Constants.Finance.Dimensions.FinancialDocumentStatusReleased.Id}
    GROUP BY FinancialDocumentItem_FinancialAccount_ID) di
 ON FinancialAccountStructure_FinancialAccount_ID = di.FinancialDocumentItem_FinancialAccount_ID
WHERE ( FinancialAccountStructure_AccountChart_Dimension_ID = {chartOfAccountsId} )
AND FinancialAccount_Special_Dimension_ID IN ({Constants.Finance.Dimensions.FinancialAccountFunctionBank.Id}, {Constants.Finance.Dimensions.FinancialAccountFunctionCreditor.Id}, {Constants.Finance.Dimensions.FinancialAccountFunctionDebtor.Id})
AND FinancialAccount_Currency_ID <> {companyCurrencyId}
AND ( FinancialAccountStructure_BOID IN ( {Constants.Finance.Objects.GeneralLedgerEntry.Id}, {Constants.Finance.Objects.GeneralLedgerGrouping.Id}, {Constants.Finance.Objects.GeneralLedgerFormula.Id} ) )
AND ( FinancialAccount_Saldo_BC <> 0)";
            // letzte Wechselkurse
            string sqlLastExchangeRates =
                $@"SELECT fdi.FinancialDocumentItem_Currency_ID, fdi.FinancialDocumentItem_CurrencyRate
FROM terpFinancialDocumentsItems fdi
INNER JOIN terpFinancialDocuments fd ON fdi.FinancialDocumentItem_FinancialDocument_ID = fd.FinancialDocument_ID
INNER JOIN
(
    SELECT FinancialDocumentItem_Currency_ID, MAX(FinancialDocument_Date) AS FinancialDocument_Date
    FROM terpFinancialDocumentsItems
    INNER JOIN terpFinancialDocuments ON FinancialDocumentItem_FinancialDocument_ID = FinancialDocument_ID
    WHERE FinancialDocument_Company_ID = {companyId}
    AND FinancialDocument_Status_Dimension_ID={Constants.Finance.Dimensions.FinancialDocumentStatusReleased.Id}
    AND FinancialDocument_BOID = {ExchangeRateDifferenceDocument.Id}
    AND FinancialDocumentItem_Currency_ID<>{companyCurrencyId}
    AND FinancialDocument_Date >= {sqlStart}
    AND FinancialDocument_Date < {sqlEnd}
    GROUP BY FinancialDocumentItem_Currency_ID
) maxDates ON maxDates.FinancialDocumentItem_Currency_ID=fdi.FinancialDocumentItem_Currency_ID AND maxDates.FinancialDocument_Date=fd.FinancialDocument_Date
WHERE fd.FinancialDocument_Company_ID = {companyId}
AND fd.FinancialDocument_Status_Dimension_ID={Constants.Finance.Dimensions.FinancialDocumentStatusReleased.Id}
AND fd.FinancialDocument_BOID = {ExchangeRateDifferenceDocument.Id}
ORDER BY fd.FinancialDocument_Number DESC";

            // The first query yields results[0], matching the argument order. In it, the derived
            // table di sums the company's released postings in the period per account: AmountFAC
            // as the foreign balance and AmountCC as the company-currency balance. Structure nodes
            // of the given chart are joined to it. They are then limited to bank, creditor and
            // debtor accounts in a foreign currency, to entry, grouping and formula nodes, and to
            // non-zero company-currency sums.
            var results = portal.GetTables(sqlSaldo, sqlLastExchangeRates);
            
            var reportHelper = new AccountBalanceReportHelper(portal);
            // The balance table goes through CalculateGroupedSaldo before it is returned, so
            // ExecuteStep reads the table as that call leaves it.
            reportHelper.CalculateGroupedSaldo(results[0], AccountBalanceReportType.None);
            
            // The second query finds, per foreign currency, the latest date of a released
            // exchange-rate-difference document in the period. It returns the items of those
            // documents on that date, highest document number first, which GetPostingExchangeRates
            // relies on.
            return (results[0], GetPostingExchangeRates(results[1]));
        }

        private Dictionary<long, decimal> GetPostingExchangeRates(Table tb)
        {
            Dictionary<long, decimal> result = new Dictionary<long, decimal>();
            for (int i = 0; i < tb.Rows.Count; i++)
            {
                var currencyId = tb.GetValueAsInt64(i, "FinancialDocumentItem_Currency_ID");
                var exchangeReate = tb.GetValueAsDecimal(i, "FinancialDocumentItem_CurrencyRate");
                // The first row per currency wins and later ones are skipped. Example: two
                // documents, numbered 7 and 9, on the same latest date give currency X the rate
                // from document 9, since it comes first.
                if (!result.Keys.Contains(currencyId))
                {
                    result.Add(currencyId, exchangeReate);
                }
            }

            return result;
        }

        /// <summary>
        /// The caller passes the company-currency sum as saldo and the foreign sum as saldoFAC. The
        /// result is the company-currency amount per foreign unit, scaled by Basis: 1100 / 1000 * 1
        /// = 1.1, or 110 with Basis 100. A zero foreign balance returns 0 instead of dividing by
        /// zero.
        /// </summary>
        private decimal GetCalculatedExchangeRate(decimal saldo, decimal saldoFAC, long currencyId)
        {
            var currency = currencyCalculator.GetCurrency(currencyId);
            if (saldoFAC == 0)
            {
                return 0;
            }

            return saldo / saldoFAC * currency.Basis;
        }

        /// <summary>
        /// Returns true for every range, so the wizard always lists this step.
        /// </summary>
        public bool IsApplicable(DateTime start, DateTime end)
        {
            return true;
        }
    }
}
