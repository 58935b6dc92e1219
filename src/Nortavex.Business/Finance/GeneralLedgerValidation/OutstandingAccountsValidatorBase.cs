/*
 * Compares, for each financial account and currency, the balance from financial account documents
 * with the summed amounts of documents still outstanding at the end date, and turns the result
 * into a validation step result. ExecuteStep asks the subclass for the accounts to check. It then
 * builds balances from the subclass's outstanding documents and from the balance calculation
 * service, and fills a difference table. When any pair disagrees, the step returns an error whose
 * details callback hands that table to the subclass's ShowResult. Each mismatching row also gets a
 * date, found by binary search over the cached document dates.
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
using Nortavex.Business.Finance.GeneralLedger;

namespace Nortavex.Business.Finance.GeneralLedgerValidation
{
    public abstract class OutstandingAccountsValidatorBase : IGeneralLedgerValidationStep
    {
        /// <summary>
        /// Used here to look up an account's short text from the cache; subclasses use it to run
        /// their queries.
        /// </summary>
        protected readonly Portal portal;
        /// <summary>
        /// Distinct document dates taken from the first GetAccountBalances call of a run, which
        /// covers the full start to end range. GetLastDifferenceDate searches this list.
        /// </summary>
        private List<DateTime> financialAccountDateTimes;

        protected abstract long GetId();
        protected abstract string GetStepCationTranslationkey();
        protected abstract string GetDescritionTranslationKey();
        protected abstract LocalizableMessage GetErrorMessage();
        protected abstract LocalizableMessage GetSuccessMessage();
        /// <summary>
        /// The returned table must have a FinancialAccount_ID column, because
        /// GetFinancialAccountsTable reads it to choose whose documents are loaded. An empty table
        /// makes ExecuteStep throw.
        /// </summary>
        public abstract Table GetAccountsIdForValidation(long companyId, long chartOfAccountsId, DateTime start, DateTime end,
            BusinessItem parentBI);
        /// <summary>
        /// Amounts are summed as returned, so each DocumentAmountTotal must already carry its sign.
        /// </summary>
        public abstract List<OutstandingAccountsDocumentDTO> GetOutstandingAccountsTable(long companyId, DateTime end, BusinessItem parentBI);
        /// <summary>
        /// Runs only when the error result's ShowDetails callback is invoked.
        /// </summary>
        public abstract void ShowResult(Table differentBalanceTable, BusinessItem parentBI);
        protected OutstandingAccountsValidatorBase(Portal portal)
        {
            this.portal = portal;
        }

        public long Id => GetId();
        public string StepCaptionTranslationKey => GetStepCationTranslationkey();
        public string DescriptionTranslationKey => GetDescritionTranslationKey();

        public GeneralLedgerValidationStepResult ExecuteStep(long companyId, long chartOfAccountsId, DateTime start, DateTime end, BusinessItem parentBI)
        {
            Table accountsTableForValidation = GetAccountsIdForValidation(companyId, chartOfAccountsId, start, end, parentBI);
            // No accounts to check is reported as an exception, not as a successful step.
            if (accountsTableForValidation.RowCount == 0)
            {
                throw new LocalizableException("noFinancialDocumentsForSelectedSettings", "There are no financial documents for the selected settings");
            }

            // Clearing the cache makes this run rebuild the date list from its own range and not
            // reuse dates from an earlier run on the same instance.
            financialAccountDateTimes = null;
            var differentBalanceTable = GetDifferentBalanceTable(companyId, start, end, parentBI, accountsTableForValidation);

            if (differentBalanceTable == null)
            {
                return new GeneralLedgerValidationStepResult()
                {
                    Message = LocalizableMessageTranslator.Translate(GetSuccessMessage()),
                    Status = GeneralLedgerValidationStepStatus.Ok
                };
            }

            return new GeneralLedgerValidationStepResult()
            {
                Message = LocalizableMessageTranslator.Translate(GetErrorMessage()),
                Status = GeneralLedgerValidationStepStatus.Error,
                ShowDetails = () => { ShowResult(differentBalanceTable, parentBI); },
            };
        }

        private Table GetDifferentBalanceTable(long companyId, DateTime start, DateTime end, BusinessItem parentBI, Table validationData)
        {
            var differentBalanceTable = CreateDifferentBalanceTable();
            var verifiableAccountBalances = GetAccountBalances(companyId, start, end, parentBI, validationData);
            SetValueInDifferentBalanceTable(companyId, start, parentBI, validationData, differentBalanceTable, verifiableAccountBalances);

            // The table holds matching accounts as well, but it is returned only if at least one
            // pair differs. An empty balance list also passes All, so no comparable accounts
            // counts as success.
            if (verifiableAccountBalances.All(c => c.FinancialAccountBalance == c.OutstandingAccountBalance))
            {
                return null;
            }

            return differentBalanceTable;
        }

        private Table CreateDifferentBalanceTable()
        {
            var differentBalanceTable = new Table();
            differentBalanceTable.Columns.Add("FinancialAccount_Currency_ID", DataTypeEnum.tInteger);
            differentBalanceTable.Columns.Add("FinancialAccount_Code", DataTypeEnum.tString);
            differentBalanceTable.Columns.Add("FinancialAccount_ID", DataTypeEnum.tInteger);
            differentBalanceTable.Columns.Add("FinancialAccount_Balance", DataTypeEnum.tDecimal);
            differentBalanceTable.Columns.Add("Outstanding_Balance", DataTypeEnum.tDecimal);
            differentBalanceTable.Columns.Add("Difference", DataTypeEnum.tDecimal);
            differentBalanceTable.Columns.Add("LastDifference", DataTypeEnum.tDate);
            return differentBalanceTable;
        }

        private List<VerifiableAccountBalances> GetAccountBalances(long companyId, DateTime start, DateTime end, BusinessItem parentBI, Table validationData)
        {
            var verifiableAccountBalances = new List<VerifiableAccountBalances>();

            var outstandingAccountsTable = GetOutstandingAccountsTable(companyId, end, parentBI);
            var financialAccountsTable = GetFinancialAccountsTable(companyId, start, end, validationData);

            // Later calls from GetLastDifferenceDate pass earlier end dates; skipping the refill
            // keeps the full list for the search.
            if (financialAccountDateTimes == null)
            {
                financialAccountDateTimes = financialAccountsTable.Select(c => c.Date).Distinct().ToList();
            }

            // Maps each account to its currency. An account that appears with two currencies
            // produces a duplicate key, and ToDictionary throws.
            var financialAccountCurrencies = financialAccountsTable
                .Select(c => new { FinancialAccountId = c.FinancialAccountId, CurrencyId = c.FinancialAccountCurrencyId })
                .Distinct().ToDictionary(c => c.FinancialAccountId, x => x.CurrencyId);
            
            foreach (long currencyId in financialAccountCurrencies.Values.Distinct())
            {
                // Keeps outstanding documents in this currency whose account has financial
                // documents in the same currency. Accounts with financial documents but no
                // outstanding documents get no entry and are never compared.
                foreach (var outstandingAccount in outstandingAccountsTable
                    .Where(c => c.DocumentCurrencyId == currencyId && financialAccountCurrencies.TryGetValue(c.DocumentFinancialAccountId, out var faCurrency) && faCurrency == currencyId)
                    .Select(c => new { AccountId = c.DocumentFinancialAccountId, Balance = c.DocumentAmountTotal })
                    .GroupBy(c => c.AccountId)
                    .ToDictionary(c => c.Key, c => c.Sum(x => x.Balance)))
                {
                    // Example: outstanding amounts 100 and -30 for account 7 in currency 2 give
                    // 70. FACBalance rows of 50 and 20 give 70, so the pair matches.
                    var financialAccountBalance = financialAccountsTable.Where(c =>
                            c.FinancialAccountId == outstandingAccount.Key && c.FinancialAccountCurrencyId == currencyId)
                        .Sum(c => c.FACBalance);

                    verifiableAccountBalances.Add(new VerifiableAccountBalances()
                    {
                        CurrencyId = currencyId,
                        FinancialAccountBalance = financialAccountBalance,
                        FinancialAccountId = outstandingAccount.Key,
                        OutstandingAccountBalance = outstandingAccount.Value,
                    });
                }
            }

            return verifiableAccountBalances;
        }

        private void SetValueInDifferentBalanceTable(long companyId, DateTime start, BusinessItem parentBI, Table validationData, Table differentBalanceTable, List<VerifiableAccountBalances> verifiableAccountBalances)
        {
            foreach (var verifiableAccountBalance in verifiableAccountBalances)
            {
                // Rows.Count - 1 addresses the row just added in every SetValue call below.
                differentBalanceTable.Rows.Add(1);
                differentBalanceTable.SetValue(differentBalanceTable.Rows.Count - 1, "FinancialAccount_Currency_ID", verifiableAccountBalance.CurrencyId);
                differentBalanceTable.SetValue(differentBalanceTable.Rows.Count - 1, "FinancialAccount_Code", portal.Cache.GetItemTextShort(verifiableAccountBalance.FinancialAccountId));
                differentBalanceTable.SetValue(differentBalanceTable.Rows.Count - 1, "FinancialAccount_ID", verifiableAccountBalance.FinancialAccountId);
                differentBalanceTable.SetValue(differentBalanceTable.Rows.Count - 1, "FinancialAccount_Balance", verifiableAccountBalance.FinancialAccountBalance);
                differentBalanceTable.SetValue(differentBalanceTable.Rows.Count - 1, "Outstanding_Balance", verifiableAccountBalance.OutstandingAccountBalance);
                // Positive when the financial balance exceeds the outstanding balance.
                differentBalanceTable.SetValue(differentBalanceTable.Rows.Count - 1, "Difference", verifiableAccountBalance.FinancialAccountBalance - verifiableAccountBalance.OutstandingAccountBalance);
                if (verifiableAccountBalance.OutstandingAccountBalance != verifiableAccountBalance.FinancialAccountBalance)
                {
                    // Only mismatching rows pay for the search, because it repeats both queries
                    // several times.
                    var lastDifferenceDate = GetLastDifferenceDate(companyId, start, parentBI, validationData, verifiableAccountBalance.FinancialAccountId);
                    differentBalanceTable.SetValue(differentBalanceTable.Rows.Count - 1, "LastDifference", lastDifferenceDate);
                }
            }
        }

        private List<FinancialDocumentItemDTO> GetFinancialAccountsTable(long companyId, DateTime start, DateTime end, Table validationData)
        {
            // Resolved from ContainerFactory on every call, including each binary-search probe.
            var calculationService = ContainerFactory.GetItem<IFinancialAccountBalanceCalculationService>();

            var financialAccountsTable = calculationService.GetFinancialAccountDocuments(companyId,
                DataTableProviderHelper.GetTableRows(validationData).Select(c => c.AsInt64("FinancialAccount_ID")).Distinct().ToList(), start, end);
            return financialAccountsTable;
        }

        /// <summary>
        /// Binary search over financialAccountDateTimes for the lowest index at which the account's
        /// balances differ when recomputed up to that date. This relies on the dates being in
        /// ascending order and on a difference persisting at later dates.
        /// </summary>
        private DateTime GetLastDifferenceDate(long companyId, DateTime start, BusinessItem parentBI, Table validationData, long financialAccountId)
        {
            int lowerIndex = 0;
            int upperIndex = financialAccountDateTimes.Count - 1;
            int foundedIndex = -1;

            while (lowerIndex <= upperIndex)
            {
                // Example with 5 dates: middle 2. If it differs there, upper becomes 1 and the
                // next middle is 0. If not, lower becomes 3 and the next middle is 3.
                int middle = lowerIndex + ((upperIndex - lowerIndex) / 2);
                var date = financialAccountDateTimes[middle];

                // Each probe recomputes every account with end set to the probe date, then picks
                // this account.
                var verifiableAccountBalance = GetAccountBalances(companyId, start, date, parentBI, validationData)
                    .FirstOrDefault(c => c.FinancialAccountId == financialAccountId);

                // An account with no entry at the probe date counts as matching, so the search
                // moves to later dates.
                if (verifiableAccountBalance != null && verifiableAccountBalance.FinancialAccountBalance != verifiableAccountBalance.OutstandingAccountBalance)
                {
                    foundedIndex = middle;
                    upperIndex = middle - 1;
                }
                else
                {
                    lowerIndex = middle + 1;
                }
            }
            
            // DateTime.MinValue is written when no probed date shows a difference.
            return foundedIndex != -1 ? financialAccountDateTimes[foundedIndex] : DateTime.MinValue;
        }

        /// <summary>
        /// The step runs for any period; the dates are ignored.
        /// </summary>
        public bool IsApplicable(DateTime start, DateTime end)
        {
            return true;
        }

        /// <summary>
        /// One comparison per currency and account pair, filled in GetAccountBalances.
        /// </summary>
        private class VerifiableAccountBalances
        {
            public long CurrencyId { get; set; }
            public long FinancialAccountId { get; set; }
            public decimal FinancialAccountBalance { get; set; }
            public decimal OutstandingAccountBalance { get; set; }
        }
    }
}
