/*
 * Per-account decimal balance for a company and date span in BC and FAC variants, plus document
 * items.
 */
using System;
using System.Collections.Generic;

namespace Nortavex.Business.Finance.GeneralLedger
{
    public interface IFinancialAccountBalanceCalculationService
    {
        decimal GetFinancialAccountBalanceBC(long companyId, long financialAccountId, DateTime dateFrom, DateTime dateTo);

        decimal GetFinancialAccountBalanceFAC(long companyId, long financialAccountId, DateTime dateFrom, DateTime dateTo);

        /// <summary>
        /// Takes a list of account ids, though the parameter name is singular.
        /// </summary>
        List<FinancialDocumentItemDTO> GetFinancialAccountDocuments(long companyId, List<long> financialAccountId, DateTime dateFrom, DateTime dateTo);
    }
}
