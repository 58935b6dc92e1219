/*
 * Reads balances and document items of financial accounts by querying released financial documents
 * of one company within a date range. The two balance methods share GetFinancialAccountBalance and
 * differ only in the suffix BC or FAC, which is appended to the summed amount column in the SQL.
 * GetFinancialAccountDocuments returns the matching items as DTOs ordered by document date.
 */
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Microsoft.VisualBasic;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Business.Finance.GeneralLedger
{
    public class FinancialAccountBalanceCalculationService : IFinancialAccountBalanceCalculationService
    {
        private readonly Portal portal;

        public FinancialAccountBalanceCalculationService(
            Portal portal)
        {
            this.portal = portal;
        }

        public decimal GetFinancialAccountBalanceBC(long companyId, long financialAccountId, System.DateTime dateFrom, System.DateTime dateTo)
        {
            return this.GetFinancialAccountBalance(companyId, financialAccountId, dateFrom, dateTo, "BC");
        }

        public decimal GetFinancialAccountBalanceFAC(long companyId, long financialAccountId, System.DateTime dateFrom, System.DateTime dateTo)
        {
            return this.GetFinancialAccountBalance(companyId, financialAccountId, dateFrom, dateTo, "FAC");
        }

        /// <summary>
        /// Returns null, not an empty list, when the company id is 0 or no account ids are given.
        /// Unlike the balance query, this one always applies dateTo.
        /// </summary>
        public List<FinancialDocumentItemDTO> GetFinancialAccountDocuments(
            long companyId, List<long> financialAccountId, System.DateTime dateFrom, System.DateTime dateTo)
        {
            var financialDocumentItems = new List<FinancialDocumentItemDTO>();

            if (companyId == default || financialAccountId.Count == 0)
            {
                return null;
            }

            string dateFromTimestamp = BusinessProperty.GetTimeStamp(dateFrom, DateFormat.ShortDate);
            // dateFrom is inclusive, and the upper bound is the start of the day after dateTo, so
            // items at any time on dateTo still match.
            string dateToTimestamp = BusinessProperty.GetTimeStamp(dateTo.AddDays(1), DateFormat.ShortDate);
            string sql = $@"SELECT FinancialDocumentItem_FinancialAccount_ID, FinancialDocumentItem_Amount, FinancialDocumentItem_AmountFAC, FinancialDocumentItem_AmountBC, FinancialDocument_Date, FinancialAccount_Currency_ID
FROM terpFinancialDocumentsItems
JOIN terpFinancialDocuments ON FinancialDocumentItem_FinancialDocument_ID = FinancialDocument_ID
JOIN terpFinancialAccounts  ON FinancialAccount_ID = FinancialDocumentItem_FinancialAccount_ID
WHERE FinancialDocument_Company_ID = {companyId} AND FinancialDocumentItem_FinancialAccount_ID IN ({string.Join(", ", financialAccountId)}) AND FinancialDocument_Status_Dimension_ID = {Constants.Finance.Dimensions.FinancialDocumentStatusReleased.Id}
AND FinancialDocument_Date >= {dateFromTimestamp}
AND FinancialDocument_Date < {dateToTimestamp}
ORDER BY FinancialDocument_Date";

            var documents = this.portal.GetTableNoCacheUpdate(sql);
            foreach (var document in documents.GetTableRows())
            {
                financialDocumentItems.Add(new FinancialDocumentItemDTO
                {
                    FinancialAccountId = document.AsInt64("FinancialDocumentItem_FinancialAccount_ID"),
                    Balance = document.AsDecimal("FinancialDocumentItem_Amount"),
                    BCBalance = document.AsDecimal("FinancialDocumentItem_AmountBC"),
                    FACBalance = document.AsDecimal("FinancialDocumentItem_AmountFAC"),
                    FinancialAccountCurrencyId = document.AsInt64("FinancialAccount_Currency_ID"),
                    Date = document.AsDateTime("FinancialDocument_Date"),
                });
            }

            return financialDocumentItems;
        }

        /// <summary>
        /// COALESCE turns an empty match into 0, and a company or account id of 0 returns 0 without
        /// querying.
        /// </summary>
        private decimal GetFinancialAccountBalance(long companyId, long financialAccountId, System.DateTime dateFrom, System.DateTime dateTo, string amountPostfix)
        {
            if (companyId == default || financialAccountId == default)
            {
                return default;
            }

            string dateFromTimestamp = BusinessProperty.GetTimeStamp(dateFrom, DateFormat.ShortDate);
            string sql = $@"SELECT COALESCE(SUM(FinancialDocumentItem_Amount{amountPostfix}),0)
FROM terpFinancialDocumentsItems
JOIN terpFinancialDocuments ON FinancialDocumentItem_FinancialDocument_ID=FinancialDocument_ID
WHERE FinancialDocument_Company_ID = {companyId} AND FinancialDocumentItem_FinancialAccount_ID = {financialAccountId} AND FinancialDocument_Status_Dimension_ID = {Constants.Finance.Dimensions.FinancialDocumentStatusReleased.Id}
AND FinancialDocument_Date >= {dateFromTimestamp}";

            // DateTime.MinValue leaves the range open-ended; otherwise the day after dateTo is the
            // exclusive upper bound.
            if (dateTo != System.DateTime.MinValue)
            {
                sql += $" AND FinancialDocument_Date < " + BusinessProperty.GetTimeStamp(dateTo.AddDays(1), DateFormat.ShortDate);
            }

            return (decimal)this.portal.GetSQLValue(sql);
        }
    }

    /// <summary>
    /// One row of the document-item query: Balance is the unsuffixed item amount, BCBalance and
    /// FACBalance are the BC and FAC amounts, and the currency is the account's.
    /// </summary>
    public class FinancialDocumentItemDTO
    {
        public long FinancialAccountId { get; set; }
        public decimal Balance { get; set; }
        public decimal BCBalance { get; set; }
        public decimal FACBalance { get; set; }
        public long FinancialAccountCurrencyId { get; set; }

        public System.DateTime Date { get; set; }
    }
}
