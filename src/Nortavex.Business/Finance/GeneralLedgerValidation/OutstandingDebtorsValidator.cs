/*
 * Supplies the debtor side of an outstanding accounts check to OutstandingAccountsValidatorBase.
 * It gives the keys and messages that name the step, a query for the financial accounts and
 * currencies used by sales documents within a chart of accounts, and a query for the sales
 * documents still unpaid at the end date. It also opens a view for the table of differing balances
 * it is handed. Both queries contain bracketed placeholder expressions that parentBI.ReplaceSQL
 * resolves before they run.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using System;
using System.Collections.Generic;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.Finance;
using Nortavex.Business.Finance.GeneralLedger;

namespace Nortavex.Business.Finance.GeneralLedgerValidation
{
    public class OutstandingDebtorsValidator : OutstandingAccountsValidatorBase
    {
        public OutstandingDebtorsValidator(Portal portal) : base(portal)
        {
        }

        /// <summary>
        /// Returns a fixed identifier to the base class.
        /// </summary>
        protected override long GetId()
        {
            return 9;
        }

        protected override string GetStepCationTranslationkey()
        {
            return "OutstandingDebtorsValidatorStepKey";
        }
        protected override string GetDescritionTranslationKey()
        {
            return "OutstandingDebtorsValidator";
        }
        /// <summary>
        /// Each message pairs a translation key with an English default text.
        /// </summary>
        protected override LocalizableMessage GetErrorMessage()
        {
            const string defaultMessage = "The result of comparing of the amount financial accounts with the balance of outstanding debtors is different";
            return new LocalizableMessage("ErrorOutstandingDebtorsValidation", defaultMessage);
        }

        protected override LocalizableMessage GetSuccessMessage()
        {
            const string defaultMessage = "The balance of the financial account is the same as the balance of outstanding debtors";
            return new LocalizableMessage("SuccessOutstandingDebtorsValidation", defaultMessage);
        }

        /// <summary>
        /// Returns one row per pair of financial account and currency, through the GROUP BY. Rows
        /// come from released financial documents of the company whose sales documents are not
        /// deleted, fall within the date range, and are either in debtor status or closed with both
        /// clearing and payment dates set. The account must also belong to the given chart of
        /// accounts.
        /// </summary>
        public override Table GetAccountsIdForValidation(long companyId, long chartOfAccountsId, DateTime start, DateTime end,
            BusinessItem parentBI)
        {
            var startDate = BusinessProperty.GetTimeStamp(start, Microsoft.VisualBasic.DateFormat.GeneralDate);
            // The end is moved one day forward and compared with "<", so documents on the end day
            // are included.
            var endDate = BusinessProperty.GetTimeStamp(end.AddDays(1), Microsoft.VisualBasic.DateFormat.GeneralDate);

            string sqlCode = $@"SELECT FinancialAccount_ID, SalesDocument_Currency_ID
FROM terpSalesDocuments
JOIN terpFinancialAccounts ON SalesDocument_FinancialAccount_ID = FinancialAccount_ID
JOIN terpFinancialDocuments ON SalesDocument_ID = FinancialDocument_SalesDocument_ID
RIGHT OUTER JOIN terpFinancialAccountsStructures ON FinancialAccountStructure_FinancialAccount_ID=FinancialAccount_ID 
WHERE
    SalesDocument_Company_ID={companyId}
AND
    SalesDocument_BOID IN ([{{GetBusinessObjectMemberIDs(4284b34c-62b1-4e6e-bdcc-be088845aaf4)}}])
AND
    SalesDocument_Edit_Status_Dimension_ID <> [{{GetItemIDbyGuid(3f7ad2d2-8d4e-4cd6-9d1c-99c27f3166e6)}}] [{{-- exclude deleted--}}]
AND
    FinancialAccountStructure_AccountChart_Dimension_ID = {chartOfAccountsId}
AND
    FinancialDocument_Status_Dimension_ID={Constants.Finance.Dimensions.FinancialDocumentStatusReleased.Id}
AND
  (SalesDocument_Status_Dimension_ID = [{{GetItemIDbyGuid(dc47d658-b927-4643-8244-f166baed424a)}}][{{-- Status Debtor--}}] OR (SalesDocument_Status_Dimension_ID = [{{GetItemIDbyGuid(b255a3d1-216c-43ec-9466-9b1942cd32de)}}][{{-- Status Closed--}}] AND SalesDocument_DateClearing IS NOT NULL  AND SalesDocument_DatePayment IS NOT NULL ))
AND
    SalesDocument_Date >= {startDate}
AND
    SalesDocument_Date < {endDate}
GROUP BY SalesDocument_Currency_ID, FinancialAccount_ID ";

            return portal.GetTableNoCacheUpdate(parentBI.ReplaceSQL(sqlCode));
        }

        /// <summary>
        /// Unlike the account query, this query has no start date: every matching document dated up
        /// to the end day is returned, ordered by date.
        /// </summary>
        public override List<OutstandingAccountsDocumentDTO> GetOutstandingAccountsTable(long companyId, DateTime end, BusinessItem parentBI)
        {
            // As in the account query, the end date is moved one day forward and compared with "<",
            // so the last day is fully included.
            var endDate = BusinessProperty.GetTimeStamp(end.AddDays(1), Microsoft.VisualBasic.DateFormat.GeneralDate);
            // A document counts as outstanding when it has no payment date or was paid after the
            // end day. The amount is kept for one set of business objects and negated for the
            // other, so a total of 120 from the second set becomes -120.
            string sqlCodeDocument = $@"
SELECT SalesDocument_ID, SalesDocument_Currency_ID,
CASE
    WHEN
        SalesDocument_BOID IN ([{{GetBusinessObjectMemberIDs(726b0d04-ddce-4863-b3ea-31841ea82434)}}])
    THEN 
        SalesDocument_AmountTotal
    WHEN
        SalesDocument_BOID IN ([{{GetBusinessObjectMemberIDs(47247c6c-8513-4c8e-bcd5-9794f736d439)}}])
    THEN
        SalesDocument_AmountTotal * (-1)
END AS DocumentAmountTotal, SalesDocument_Date, SalesDocument_FinancialAccount_ID
FROM terpSalesDocuments
WHERE
    SalesDocument_Company_ID={companyId}
AND
    SalesDocument_BOID IN ([{{GetBusinessObjectMemberIDs(4284b34c-62b1-4e6e-bdcc-be088845aaf4)}}])
AND
    SalesDocument_Edit_Status_Dimension_ID <> [{{GetItemIDbyGuid(3f7ad2d2-8d4e-4cd6-9d1c-99c27f3166e6)}}] [{{-- exclude deleted--}}]
AND
    (SalesDocument_Status_Dimension_ID = [{{GetItemIDbyGuid(dc47d658-b927-4643-8244-f166baed424a)}}][{{-- Status Debtor--}}] OR (SalesDocument_Status_Dimension_ID = [{{GetItemIDbyGuid(b255a3d1-216c-43ec-9466-9b1942cd32de)}}][{{-- Status Closed--}}] AND SalesDocument_DateClearing IS NOT NULL  AND SalesDocument_DatePayment IS NOT NULL ))
AND
    {endDate} > SalesDocument_Date
AND
    (SalesDocument_DatePayment IS NULL OR SalesDocument_DatePayment >= {endDate} )
ORDER BY SalesDocument_Date";
            var documentsTable = portal.GetTable(parentBI.ReplaceSQL(sqlCodeDocument));
            var docs = new List<OutstandingAccountsDocumentDTO>();
            // Each row becomes one DTO; an empty result gives an empty list.
            foreach (var row in documentsTable.GetTableRows())
            {
                docs.Add(new OutstandingAccountsDocumentDTO()
                {
                    DocumentId = row.AsInt64("SalesDocument_ID"),
                    DocumentCurrencyId = row.AsInt64("SalesDocument_Currency_ID"),
                    DocumentAmountTotal = row.AsDecimal("DocumentAmountTotal"),
                    DocumentDate = row.AsDateTime("SalesDocument_Date"),
                    DocumentFinancialAccountId = row.AsInt64("SalesDocument_FinancialAccount_ID")
                });
            }

            return docs;
        }

        public override void ShowResult(Table differentBalanceTable, BusinessItem parentBI)
        {
            // Details must be set before Show, because the view's grid takes its table from that
            // property when it refreshes.
            ValidationResultGridView validationResultGridView = parentBI.CreateTypedItem<ValidationResultGridView>(Objects.DifferenceOutstandingDebtorsOfFinancialAccounts.Guid, false);
            validationResultGridView.Details = differentBalanceTable;
            validationResultGridView.Show();
        }
    }
}
