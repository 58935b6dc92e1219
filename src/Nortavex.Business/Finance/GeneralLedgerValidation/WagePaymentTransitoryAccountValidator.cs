/*
 * Runs general ledger validation step 7, which checks that no system account in a chart of
 * accounts has a non-zero company-currency balance from released documents in a date range.
 * ExecuteStep runs one SQL query through the portal. Any returned row makes the step fail with a
 * translated error message and a ShowDetails callback that opens the offending accounts in a grid.
 * An empty result gives an Ok status with a success message. IsApplicable accepts every date
 * range.
 */
using System;
using OblaTec.BW2Browser;
using Microsoft.VisualBasic;
using static Nortavex.Business.Constants;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Business.Finance.GeneralLedgerValidation
{
    public class WagePaymentTransitoryAccountValidator : IGeneralLedgerValidationStep
    {
        private readonly Portal portal;

        public WagePaymentTransitoryAccountValidator(Portal portal)
        {
            this.portal = portal;
        }

        public long Id => 7;
        public string StepCaptionTranslationKey => "WagePaymentTransitoryAccountValidatorStepKey";
        public string DescriptionTranslationKey => "WagePaymentTransitoryAccountValidation";

        public GeneralLedgerValidationStepResult ExecuteStep(long companyId, long chartOfAccountsId, DateTime start, DateTime end, BusinessItem parentBI)
        {
            var table = LoadData(companyId, chartOfAccountsId, start, end);

            if (table.RowCount > 0)
            {
                // The ShowDetails lambda captures the table, so the grid shows exactly the rows
                // that caused the error without querying again.
                return new GeneralLedgerValidationStepResult
                {
                    Message = LocalizableMessageTranslator.Translate(GetErrorMessage()),
                    Status = GeneralLedgerValidationStepStatus.Error,
                    ShowDetails = () =>
                    {
                        var item = parentBI.CreateTypedItem<ValidationResultGridView>(Nortavex.Business.Constants.Finance.Objects.SystemAccountWithNotEmptyBalance.Guid, false);
                        item.Details = table;
                        item.Show();
                    }
                };
            }

            return new GeneralLedgerValidationStepResult
            {
                Message = LocalizableMessageTranslator.Translate(GetSuccessMessage()),
                Status = GeneralLedgerValidationStepStatus.Ok
            };
        }

        public bool IsApplicable(DateTime start, DateTime end)
        {
            return true;
        }

        private Table LoadData(long companyId, long chartOfAccountsId, DateTime start, DateTime end)
        {
            var startTimeStamp = BusinessProperty.GetTimeStamp(start, DateFormat.GeneralDate);
            // The upper bound is the day after end, and the query compares with <, so documents
            // dated any time on the end day are included. For example, an end of 31 January gives
            // FinancialDocument_Date < 1 February.
            var endTimeStamp = BusinessProperty.GetTimeStamp(end.AddDays(1), DateFormat.GeneralDate);

            // The subquery sums item amounts per account over the company's released documents in
            // the range. The outer query keeps structure entries of the chart whose BOID is one of
            // the three ledger types and whose account is a system account. The CASE expressions
            // report the structure's own code and ID when its code is non-empty, and otherwise the
            // linked account's code and ID. An account with no documents gets a NULL sum from the
            // LEFT JOIN, and NULL <> 0 is not true, so such accounts are never reported.
            var query = $@"SELECT 
CASE
    WHEN FinancialAccountStructure_Code!= ''
        THEN FinancialAccountStructure_Code
    ELSE
        FinancialAccount_Code END
AS FinancialAccount_Code,
CASE
    WHEN FinancialAccountStructure_Code!= ''
        THEN FinancialAccountStructure_ID
    ELSE
        FinancialAccountStructure_FinancialAccount_ID END
AS  FinancialAccount_ID, 
di.FinancialAccount_Saldo_BC
FROM terpFinancialAccountsStructures LEFT OUTER JOIN terpFinancialAccounts ON FinancialAccountStructure_FinancialAccount_ID=FinancialAccount_ID 
LEFT JOIN (
    SELECT FinancialDocumentItem_FinancialAccount_ID, 
    SUM(FinancialDocumentItem_AmountFAC) As FinancialAccount_Saldo,
    SUM(FinancialDocumentItem_AmountCC) As FinancialAccount_Saldo_BC
    FROM terpFinancialDocumentsItems
    INNER JOIN terpFinancialDocuments ON FinancialDocumentItem_FinancialDocument_ID = FinancialDocument_ID
    WHERE FinancialDocument_Date >= {startTimeStamp}
    AND FinancialDocument_Date < {endTimeStamp}
    AND FinancialDocument_Company_ID = {companyId}
    AND FinancialDocument_Status_Dimension_ID={Nortavex.Business.Constants.Finance.Dimensions.FinancialDocumentStatusReleased.Id}
    GROUP BY FinancialDocumentItem_FinancialAccount_ID) di
 ON FinancialAccountStructure_FinancialAccount_ID = di.FinancialDocumentItem_FinancialAccount_ID
WHERE ( FinancialAccountStructure_AccountChart_Dimension_ID = {chartOfAccountsId} ) 
AND ( FinancialAccountStructure_BOID IN ( {Nortavex.Business.Constants.Finance.Objects.GeneralLedgerEntry.Id}, {Nortavex.Business.Constants.Finance.Objects.GeneralLedgerGrouping.Id}, {Nortavex.Business.Constants.Finance.Objects.GeneralLedgerFormula.Id} ) )
AND ( FinancialAccount_Type_Dimension_ID = {Nortavex.Business.Constants.Finance.Dimensions.FinancialAccountTypeSystem.Id})
AND ( FinancialAccount_Saldo_BC <> 0)";
            return portal.GetTableNoCacheUpdate(query);
        }

        private LocalizableMessage GetErrorMessage()
        {
            var value = "Not all balances on system accounts are equal to 0.0";

            // Pairs a translation key with English text, and ExecuteStep passes the message
            // through LocalizableMessageTranslator.Translate.
            return new LocalizableMessage("ErrorWagePaymentTransitoryAccountValidation", value);
        }

        private LocalizableMessage GetSuccessMessage()
        {
            var value = "All balances on the system accounts are equal to 0.0";

            return new LocalizableMessage("SuccessWagePaymentTransitoryAccountValidation", value);
        }
    }
}
