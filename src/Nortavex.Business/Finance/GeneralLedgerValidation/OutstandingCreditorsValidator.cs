/*
 * Supplies the creditor side of the outstanding-accounts comparison: step identity and messages,
 * the SQL that picks accounts from purchase documents, the SQL that loads purchase documents still
 * unpaid at the end date with signed amounts, and the grid that shows the differences. Both
 * queries share the company, business object, edit-status and status filters, so the accounts
 * checked and the documents summed come from the same document set. The account query additionally
 * requires a released financial document, the chart of accounts and the start date.
 */
using System;
using System.Collections.Generic;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Microsoft.VisualBasic;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.Finance;
using static Nortavex.Business.Constants.Finance.Dimensions;
using Nortavex.Business.Finance.GeneralLedger;

namespace Nortavex.Business.Finance.GeneralLedgerValidation
{
    public class OutstandingCreditorsValidator : OutstandingAccountsValidatorBase
    {
        public OutstandingCreditorsValidator(Portal portal) : base(portal)
        {
        }

        protected override long GetId()
        {
            // Surfaces through the base class's Id property.
            return 10;
        }

        protected override string GetStepCationTranslationkey()
        {
            return "OutstandingCreditorsValidatorStepKey";
        }

        protected override string GetDescritionTranslationKey()
        {
            return "OutstandingCreditorsValidator";
        }

        protected override LocalizableMessage GetErrorMessage()
        {
            string message = "The result of comparing of the amount financial accounts with the balance of outstanding creditors is different";
            return new LocalizableMessage("ErrorOutstandingCreditorsValidation", message);
        }

        protected override LocalizableMessage GetSuccessMessage()
        {
            string message = "The balance of the financial account is the same as the balance of outstanding creditors";
            return new LocalizableMessage("SuccessOutstandingCreditorsValidation", message);
        }

        public override Table GetAccountsIdForValidation(long companyId, long chartOfAccountsId, DateTime start, DateTime end,
            BusinessItem parentBI)
        {
            // Start is compared with >=, so documents on the start day are included.
            var dateStart = BusinessProperty.GetTimeStamp(start, DateFormat.GeneralDate);
            var dateEnd = BusinessProperty.GetTimeStamp(end.AddDays(1), DateFormat.GeneralDate);
            // In this interpolated string the doubled braces produce literal [{...}] tokens, which
            // ReplaceSQL handles before the query runs. companyId, chartOfAccountsId and the
            // released-status Id are inlined directly. GROUP BY yields one row per currency and
            // account pair; the base class reads only FinancialAccount_ID.
            var sql = $@"
SELECT FinancialAccount_ID, PurchaseDocument_Currency_ID
FROM terpPurchaseDocuments
JOIN terpFinancialAccounts ON PurchaseDocument_FinancialAccount_ID = FinancialAccount_ID
JOIN terpFinancialDocuments ON PurchaseDocument_ID = FinancialDocument_PurchaseDocument_ID
RIGHT OUTER JOIN terpFinancialAccountsStructures ON FinancialAccountStructure_FinancialAccount_ID=FinancialAccount_ID 
WHERE
    PurchaseDocument_Company_ID = {companyId}
AND
    PurchaseDocument_BOID IN ( [{{GetBusinessObjectMemberIDs(4a317c30-c5a4-46f6-839a-793bdbb6ffa9)}}] )
AND
    PurchaseDocument_Edit_Status_Dimension_ID <> [{{GetItemIDbyGuid(3f7ad2d2-8d4e-4cd6-9d1c-99c27f3166e6)}}] [{{-- exclude deleted--}}] 
AND
    FinancialAccountStructure_AccountChart_Dimension_ID = {chartOfAccountsId}
AND
    FinancialDocument_Status_Dimension_ID={FinancialDocumentStatusReleased.Id}
AND
    (PurchaseDocument_Status_Dimension_ID = [{{GetItemIDbyGuid(b842f2c2-37a3-47c0-9c10-1fcedc7fb501)}}]
    OR (PurchaseDocument_Status_Dimension_ID = [{{GetItemIDbyGuid(d9ca7285-0bdd-4e66-b529-3e7829b494d8)}}] AND  PurchaseDocument_DateClearing IS NOT NULL AND PurchaseDocument_DatePayment IS NOT NULL) )
AND
    PurchaseDocument_Date >= {dateStart}
AND
    PurchaseDocument_Date < {dateEnd}
Group By PurchaseDocument_Currency_ID, FinancialAccount_ID";

            // ReplaceSQL has to run first so the bracketed tokens are resolved before the portal
            // executes the text.
            return portal.GetTable(parentBI.ReplaceSQL(sql));
        }

        public override List<OutstandingAccountsDocumentDTO> GetOutstandingAccountsTable(long companyId, DateTime end, BusinessItem parentBI)
        {
            // As when selecting accounts, the end date is moved one day forward and compared with
            // "<", so the last day is fully included.
            var timeStampEnd = BusinessProperty.GetTimeStamp(end.AddDays(1), DateFormat.GeneralDate);

            // The CASE makes documents from one business-object member set positive and those from
            // the other negative. A document whose BOID is in neither set gets NULL. A document
            // counts as outstanding if it has no payment date or its payment date falls on or
            // after the moved end. There is no lower date bound, so documents dated before start
            // still count.
            var sql = $@"
SELECT PurchaseDocument_ID, PurchaseDocument_Currency_ID,
CASE
    WHEN
        PurchaseDocument_BOID IN ([{{GetBusinessObjectMemberIDs(6695f1e8-8e7c-4bf0-9cde-94aa4f77da55)}}])
    THEN 
        PurchaseDocument_AmountTotal
    WHEN
        PurchaseDocument_BOID IN ([{{GetBusinessObjectMemberIDs(4cc37df5-22b3-4e5f-b6d2-7e5a0ea0daab)}}])
    THEN
        PurchaseDocument_AmountTotal * (-1)
END AS DocumentAmountTotal,
PurchaseDocument_Date, PurchaseDocument_FinancialAccount_ID
FROM terpPurchaseDocuments
WHERE
    PurchaseDocument_Company_ID = {companyId}
AND
    PurchaseDocument_BOID IN ( [{{GetBusinessObjectMemberIDs(4a317c30-c5a4-46f6-839a-793bdbb6ffa9)}}] )
AND
    PurchaseDocument_Edit_Status_Dimension_ID <> [{{GetItemIDbyGuid(3f7ad2d2-8d4e-4cd6-9d1c-99c27f3166e6)}}] [{{-- exclude deleted--}}] 
AND (PurchaseDocument_Status_Dimension_ID = [{{GetItemIDbyGuid(b842f2c2-37a3-47c0-9c10-1fcedc7fb501)}}]
    OR (PurchaseDocument_Status_Dimension_ID = [{{GetItemIDbyGuid(d9ca7285-0bdd-4e66-b529-3e7829b494d8)}}] AND  PurchaseDocument_DateClearing IS NOT NULL AND PurchaseDocument_DatePayment IS NOT NULL) )
AND
    {timeStampEnd} > PurchaseDocument_Date
AND
    (PurchaseDocument_DatePayment IS NULL OR PurchaseDocument_DatePayment >= {timeStampEnd})
ORDER BY PurchaseDocument_Date";

            var table = portal.GetTable(parentBI.ReplaceSQL(sql));

            var result = new List<OutstandingAccountsDocumentDTO>();
            // Column names read here must match the SELECT aliases, including DocumentAmountTotal
            // from the CASE.
            foreach (var row in table.GetTableRows())
            {
                result.Add(new OutstandingAccountsDocumentDTO()
                {
                    DocumentId = row.AsInt64("PurchaseDocument_ID"),
                    DocumentCurrencyId = row.AsInt64("PurchaseDocument_Currency_ID"),
                    DocumentAmountTotal = row.AsDecimal("DocumentAmountTotal"),
                    DocumentDate = row.AsDateTime("PurchaseDocument_Date"),
                    DocumentFinancialAccountId = row.AsInt64("PurchaseDocument_FinancialAccount_ID")
                });
            }

            return result;
        }

        public override void ShowResult(Table differentBalanceTable, BusinessItem parentBI)
        {
            // The form is created from the Guid of the difference-grid object and receives the
            // whole difference table, matching rows included.
            var form = parentBI.CreateTypedItem<ValidationResultGridView>(Objects.DifferenceOutstandingCreditorsOfFinancialAccounts.Guid);
            form.Details = differentBalanceTable;
            form.Show();
        }
    }
}
