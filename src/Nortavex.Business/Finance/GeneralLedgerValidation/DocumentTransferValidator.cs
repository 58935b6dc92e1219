/*
 * Counts the documents in a date range that the database still marks as transferable. It covers
 * sales and purchase documents of the given company and expense-report purchase documents, sent as
 * one batch of three count queries. A non-zero total makes the step fail. The failure carries a
 * deferred action that opens a list of the untransferred documents for the same company and
 * period. The wizard finds this step by Id, runs ExecuteStep, and invokes that action later when
 * the user opens the result row.
 */
using System;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using Microsoft.VisualBasic;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.Finance.Objects;
using Nortavex.Common;

namespace Nortavex.Business.Finance.GeneralLedgerValidation
{
    public class DocumentTransferValidator : IGeneralLedgerValidationStep
    {
        private readonly Portal portal;

        public DocumentTransferValidator(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Key the wizard uses both to match selected grid rows with LINQ Single and to store
        /// results, so no other step may return 1.
        /// </summary>
        public long Id => 1L;

        public string StepCaptionTranslationKey => "DocumentTransferValidatorStepKey";

        public string DescriptionTranslationKey => "DocumentTransferValidator";

        /// <summary>
        /// chartOfAccountsId is not read here; the outcome depends only on company and period.
        /// </summary>
        public GeneralLedgerValidationStepResult ExecuteStep(long companyId, long chartOfAccountsId, DateTime start,
            DateTime end, BusinessItem parentBI)
        {
            long countDebitorsDocuments = 0;
            long countCreditorsDocuments = 0;
            long countExpenseDocuments = 0;

            using (var dbScript = portal.CreateDBScript())
            {
                // Both stamps go into BETWEEN, which includes documents dated exactly at start or
                // at end.
                string lo_StartDate = BusinessProperty.GetTimeStamp(start, DateFormat.GeneralDate);
                string lo_EndDate = BusinessProperty.GetTimeStamp(end, DateFormat.GeneralDate);

                // The three selects are queued under names and run together by Execute; each name
                // is used again below to pick its result table.
                dbScript.AddSelect("debitorsDocuments",
                    portal.ReplaceSQL(
                        "SELECT COUNT(SalesDocument_ID) As [Count] FROM terpSalesDocuments WHERE [{SQLTemplate.SalesDocuments.WhereTransferable}] " +
                        $" AND SalesDocument_Company_ID = {companyId} AND SalesDocument_Date BETWEEN {lo_StartDate} AND {lo_EndDate}",
                        false));
                dbScript.AddSelect("creditorsDocuments",
                    portal.ReplaceSQL(
                        "SELECT COUNT(PurchaseDocument_ID) As [Count] FROM terpPurchaseDocuments WHERE [{SQLTemplate.PurchaseDocuments.WhereTransferable}] " +
                        $" AND PurchaseDocument_Company_ID = {companyId} AND  PurchaseDocument_Date BETWEEN {lo_StartDate} AND {lo_EndDate}",
                        false));
                // The template sits inside a nested string literal, so its braces reach ReplaceSQL
                // as text; written bare in this $@ string, {SQLTemplate...} would be compiled as a
                // C# expression.
                dbScript.AddSelect("expenseDocuments",
                    portal.ReplaceSQL(
                        $@"SELECT COUNT(PurchaseDocument_ID) As [Count] FROM terpPurchaseDocuments " +
                        $" WHERE [{"{SQLTemplate.ExpenseReports.WhereTransferable}"}] " +
                        $" AND PurchaseDocument_Date BETWEEN {lo_StartDate} AND {lo_EndDate}",
                        false));

                var results = dbScript.Execute();
                // COUNT yields exactly one row even when nothing matches, so row 0 is always there
                // to read.
                countDebitorsDocuments = results.GetTable("debitorsDocuments").GetValueAsInt64(0, "Count");
                countCreditorsDocuments = results.GetTable("creditorsDocuments").GetValueAsInt64(0, "Count");
                countExpenseDocuments = results.GetTable("expenseDocuments").GetValueAsInt64(0, "Count");
            }

            // Example: 2 sales, 0 purchase and 1 expense document give 3, which is above zero and
            // returns Error with a drill-down.
            var sumOfDocuments = countDebitorsDocuments + countCreditorsDocuments + countExpenseDocuments;
            if (sumOfDocuments > 0)
            {
                return new GeneralLedgerValidationStepResult
                {
                    Message = LocalizableMessageTranslator.Translate(GetErrorMessage()),
                    Status = GeneralLedgerValidationStepStatus.Error,
                    ShowDetails = () =>
                    {
                        var bi = parentBI.CreateItem(Nortavex.Business.Constants.Finance.Objects.NotTransferredFinancialDocuments.Guid);
                        bi.Properties["Runtime_CompanyID"].Value = companyId;
                        bi.Properties["Runtime_StartDate"].Value = start;
                        bi.Properties["Runtime_EndDate"].Value = end;
                        bi.Show();
                    }
                };
            }
            else
            {
                return new GeneralLedgerValidationStepResult
                {
                    Message = LocalizableMessageTranslator.Translate(GetSuccessMessage()),
                    Status = GeneralLedgerValidationStepStatus.Ok
                };
            }
        }

        private LocalizableMessage GetErrorMessage()
        {
            var defaultMessage = "Not all financial documents have been transferred";
            return new LocalizableMessage("ErrorDocumentTransferValidation", defaultMessage);
        }

        private LocalizableMessage GetSuccessMessage()
        {
            var defaultMessage = "All financial documents have been transferred";
            return new LocalizableMessage("SuccessDocumentTransferValidation", defaultMessage);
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
