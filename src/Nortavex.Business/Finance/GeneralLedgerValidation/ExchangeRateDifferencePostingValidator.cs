/*
 * Reports foreign currencies that have released postings in the period but no released
 * exchange-rate difference document dated on the period's last day. ExecuteStep runs two
 * independent queries through the same portal. The first finds non-company currencies of released
 * period documents that lack such a document on the end date. The second loads the chart's account
 * balance tree, groups it as an income statement and keeps the distinct currencies of
 * income-statement rows. Only currencies found by both queries are reported, so an empty
 * intersection gives an Ok result.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Microsoft.VisualBasic;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.Finance;
using Nortavex.Business.Finance.GeneralLedger;
using static Nortavex.Business.Constants.Finance.Dimensions;

namespace Nortavex.Business.Finance.GeneralLedgerValidation
{
    /// <summary>
    /// Step 5 reports foreign currencies used in released documents of the period that have no
    /// exchange-rate difference document dated on the last day.
    /// </summary>
    public class ExchangeRateDifferencePostingValidator : IGeneralLedgerValidationStep
    {
        /// <summary>
        /// Serves both queries, the report helper and the cache lookup that turns currency IDs into
        /// display text.
        /// </summary>
        private readonly Portal portal;

        public ExchangeRateDifferencePostingValidator(Portal portal)
        {
            this.portal = portal;
        }

        public long Id => 5;

        public string StepCaptionTranslationKey => "ExchangeRateDifferencePostingValidatorStepKey";

        public string DescriptionTranslationKey => "ExchangeRateDifferencePostingValidator";

        public GeneralLedgerValidationStepResult ExecuteStep(long companyId, long chartOfAccountsId, DateTime start, DateTime end, BusinessItem parentBI)
        {
            // The SQL uses DISTINCT, so each currency appears at most once in this list.
            List<long> documentItemCurrencies = GetCurrenciesFromFinancialDocuments(companyId, start, end);
            // Only currencies of income-statement accounts with a non-zero company-currency
            // balance in the period end up here.
            List<long> financialAccountCurrencies = GetCurrenciesFromFinancialAccountBalanceReport(companyId, chartOfAccountsId, start, end);

            // The check keeps only the currencies found by both queries, namely those that have
            // unrevalued postings and that also occur on income-statement accounts with a balance.
            List<long> currenciesWithoutExchangeRatePostings = documentItemCurrencies.Where(c => financialAccountCurrencies.Contains(c)).ToList();

            // For example, document currencies [2, 3, 7] and account currencies [3, 9] leave [3],
            // which is an error; the result order follows the first list. The error result sets no
            // ShowDetails, so the message text is the only detail given.
            if (currenciesWithoutExchangeRatePostings.Any())
            {
                return new GeneralLedgerValidationStepResult()
                {
                    Message = LocalizableMessageTranslator.Translate(GetErrorMessage(currenciesWithoutExchangeRatePostings)),
                    Status = GeneralLedgerValidationStepStatus.Error
                };
            }
            return new GeneralLedgerValidationStepResult()
            {
                Message = LocalizableMessageTranslator.Translate(GetSuccessMessage()),
                Status = GeneralLedgerValidationStepStatus.Ok
            };
        }

        /// <summary>
        /// Returns foreign currencies with released postings from start.Date up to and including
        /// end.Date that have no exchange-rate difference document in the end-date window.
        /// </summary>
        private List<long> GetCurrenciesFromFinancialDocuments(long companyId, DateTime start, DateTime end)
        {
            // Every bound uses .Date, so a time part on start or end never moves the range.
            string startSql = BusinessProperty.GetTimeStamp(start.Date, DateFormat.GeneralDate);
            string endSql = BusinessProperty.GetTimeStamp(end.Date, DateFormat.GeneralDate);
            // This one bound serves twice: it is the exclusive upper limit of the whole period and
            // of the end-date window. For example, an end of 31 March 18:00 gives 31 March as
            // endSql and 1 April as endSqlPlus1, so the window is the whole of 31 March.
            string endSqlPlus1 = BusinessProperty.GetTimeStamp(end.Date.AddDays(1), DateFormat.GeneralDate);
            // The main SELECT drops this currency, so only foreign currencies can ever be
            // reported.
            long companyCurrencyId = ContainerFactory.GetItem<ICurrencyCalculator>().GetCompanyCurrency(companyId).Id;
            // The CTE collects currencies that already have a released exchange-rate difference
            // document dated exactly on the end date. The LEFT JOIN with IS NULL then keeps only
            // the period currencies that are not in that set.
            string sql = $@"WITH exchangeRateDifferenceDocuments (FinancialDocumentItem_Currency_ID) AS
(
SELECT DISTINCT(FinancialDocumentItem_Currency_ID)
FROM terpFinancialDocumentsItems
INNER JOIN terpFinancialDocuments ON FinancialDocumentItem_FinancialDocument_ID = FinancialDocument_ID
WHERE FinancialDocument_Date >= {endSql}
AND FinancialDocument_Date < {endSqlPlus1}
AND FinancialDocument_Company_ID = {companyId}
AND FinancialDocument_Status_Dimension_ID={FinancialDocumentStatusReleased.Id}
AND FinancialDocument_BOID = {Objects.ExchangeRateDifferenceDocument.Id}
)
SELECT DISTINCT(fdi.FinancialDocumentItem_Currency_ID)
FROM terpFinancialDocumentsItems fdi
INNER JOIN terpFinancialDocuments ON FinancialDocumentItem_FinancialDocument_ID = FinancialDocument_ID
LEFT JOIN exchangeRateDifferenceDocuments ON exchangeRateDifferenceDocuments.FinancialDocumentItem_Currency_ID = fdi.FinancialDocumentItem_Currency_ID
WHERE FinancialDocument_Date >= {startSql}
AND FinancialDocument_Date < {endSqlPlus1}
AND FinancialDocument_Company_ID = {companyId}
AND FinancialDocument_Status_Dimension_ID={FinancialDocumentStatusReleased.Id}
AND fdi.FinancialDocumentItem_Currency_ID<>{companyCurrencyId}
AND exchangeRateDifferenceDocuments.FinancialDocumentItem_Currency_ID IS NULL
";
            // Each row yields one currency ID read as Int64; an empty table gives an empty list,
            // which makes the whole step pass.
            return this.portal.GetTable(sql).GetTableRows().Select(c => c.AsInt64(BusinessClasses.FinancialDocumentItemFacClass.PropertyNames.FinancialDocumentItem_Currency_ID)).ToList();
        }
        /// <summary>
        /// Builds the same balance query as the balance validators but without an account
        /// restriction. It uses .Date on both bounds, so documents dated at any time on the last
        /// day are included.
        /// </summary>
        private List<long> GetCurrenciesFromFinancialAccountBalanceReport(long companyId, long chartOfAccountsId, DateTime start, DateTime end)
        {
            string timeStamp1 = BusinessProperty.GetTimeStamp(start.Date, DateFormat.GeneralDate);
            string timeStamp2 = BusinessProperty.GetTimeStamp(end.Date.AddDays(1), DateFormat.GeneralDate);

            // Because of the LEFT JOIN, structure nodes without period postings get a NULL
            // FinancialAccount_Saldo_BC. NULL <> 0 is not true in SQL, so these nodes drop out
            // together with the zero balances.
            string sql = string.Format(@"SELECT 
FinancialAccountStructure_BOID, 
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
    WHERE FinancialDocument_Date >= {0}
    AND FinancialDocument_Date < {1}
    AND FinancialDocument_Company_ID = {2}
    AND FinancialDocument_Status_Dimension_ID={3}
    GROUP BY FinancialDocumentItem_FinancialAccount_ID) di
 ON FinancialAccountStructure_FinancialAccount_ID = di.FinancialDocumentItem_FinancialAccount_ID
WHERE ( FinancialAccountStructure_AccountChart_Dimension_ID = {4} ) 
AND ( FinancialAccountStructure_BOID IN ( {5}, {6}, {7} ) )
AND ( FinancialAccount_Saldo_BC <> 0)"
                                                                              , timeStamp1
                                                                              , timeStamp2
                                                                              , companyId
                                                                              , Constants.Finance.Dimensions.FinancialDocumentStatusReleased.Id
                                                                              , chartOfAccountsId
                                                                              , Objects.GeneralLedgerEntry.Id
                                                                              , Objects.GeneralLedgerGrouping.Id
                                                                              , Objects.GeneralLedgerFormula.Id);
            Table resultTable = portal.GetTableNoCacheUpdate(sql);
            // Grouping with IncomeStatement fills Report_Type, which the filter below depends on.
            new AccountBalanceReportHelper(portal).CalculateGroupedSaldo(resultTable, AccountBalanceReportType.IncomeStatement);

            // The filter drops balance-sheet rows, so a currency that is used only on
            // balance-sheet accounts never counts as missing.
            resultTable.Filters.Add(
                resultTable.Columns.get_Column(BusinessClasses.FinancialAccountTempStructureClass.PropertyNames.Report_Type).Index,
                FilterOperator.equal,
                AccountBalanceReportType.IncomeStatement);
            // Filter() applies the filter just added, so GetTableRows returns only the
            // income-statement rows.
            resultTable.Filters.Filter();
            // Distinct is used because many accounts can share one currency.
            return resultTable.GetTableRows().Select(c => c.AsInt64(BusinessClasses.FinancialAccountTempStructureClass.PropertyNames.FinancialAccount_Currency_ID)).Distinct().ToList();
        }

        /// <summary>
        /// The message lists every reported currency joined with ", ", so two IDs become their two
        /// short texts separated by a comma.
        /// </summary>
        private LocalizableMessage GetErrorMessage(List<long> currenciesWithoutExchangeRatePostings)
        {
            LocalizableMessage message = new LocalizableMessage("ErrorExchangeRateDifferencePostingValidation", $"Exchange rate difference postings are missing for the currencies: [{{currencies}}]");
            // Currency IDs are shown through their short text from the cache, not as raw numbers.
            message.SetString("currencies", string.Join(", ", currenciesWithoutExchangeRatePostings.Select(x => this.portal.Cache.GetItemTextShort(x))));
            return message;
        }

        /// <summary>
        /// Has no placeholders, because the pass case has no values to show.
        /// </summary>
        private LocalizableMessage GetSuccessMessage()
        {
            string defaultMessage = $"Exchange rate difference postings are existing";
            return new LocalizableMessage("SuccessExchangeRateDifferencePostingValidation", defaultMessage);
        }

        /// <summary>
        /// Always true, so this step runs for every period, even one that has no foreign-currency
        /// postings; in that case both lists are empty and the step passes.
        /// </summary>
        public bool IsApplicable(DateTime start, DateTime end) => true;
    }
}
