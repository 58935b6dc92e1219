/*
 * Checks that the earnings total from the balance-sheet side of a chart of accounts equals the
 * total from the income-statement side, for one company and period. ExecuteStep loads per-account
 * sums of released document items for the period and passes the table to
 * AccountBalanceReportHelper. It then sums Balance_Total_Saldo separately for the rows of each
 * report type. Equal sums give an Ok result that carries the earnings figure. Different sums give
 * an Error result whose ShowDetails delegate opens a detail item seeded with both sums and the
 * query inputs.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.Finance;
using Nortavex.Business.Finance.GeneralLedger;
using System;
using Microsoft.VisualBasic;
using OblaTec.BW2Global;
using System.Linq;
using static Nortavex.Business.Constants.Finance.Dimensions;

namespace Nortavex.Business.Finance.GeneralLedgerValidation
{
    public class BalanceIncomeEarningsValidator : IGeneralLedgerValidationStep
    {
        private readonly Portal portal;

        public BalanceIncomeEarningsValidator(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Fixed step number 2 among the validation steps; the two properties below return
        /// translation keys, not display text.
        /// </summary>
        public long Id => 2;

        public string StepCaptionTranslationKey => "BalanceIncomeEarningsValidatorStepKey";

        public string DescriptionTranslationKey => "BalanceIncomeEarningsValidator";

        public GeneralLedgerValidationStepResult ExecuteStep(long companyId, long chartOfAccountsId, DateTime start, DateTime end, BusinessItem parentBI)
        {
            // The table has one row per chart-structure node with a nonzero company-currency sum
            // for the period; the helper's return value is not used, and both totals are read from
            // balanceTable afterwards.
            Table balanceTable = LoadData(companyId, chartOfAccountsId, start, end);

            AccountBalanceReportHelper reportHelper = new AccountBalanceReportHelper(portal);
            reportHelper.CalculateGroupedSaldo(balanceTable, AccountBalanceReportType.IncomeStatement);

            // Both totals are plain decimal sums filtered by Report_Type, so a report type with no
            // rows sums to 0; a period with no postings gives 0 = 0 and passes.
            var balanceSheetSaldo = balanceTable.GetTableRows().Where(r => r.AsInt32(BusinessClasses.FinancialAccountTempStructureClass.PropertyNames.Report_Type) == (int)AccountBalanceReportType.BalanceSheet).Select(r => r.AsDecimal(BusinessClasses.FinancialAccountTempStructureClass.PropertyNames.Balance_Total_Saldo)).Sum();
            var incomeStaementSaldo = balanceTable.GetTableRows().Where(r => r.AsInt32(BusinessClasses.FinancialAccountTempStructureClass.PropertyNames.Report_Type) == (int)AccountBalanceReportType.IncomeStatement).Select(r => r.AsDecimal(BusinessClasses.FinancialAccountTempStructureClass.PropertyNames.Balance_Total_Saldo)).Sum();

            // Exact decimal comparison with no tolerance: 1250.00 against 1249.99 is an error.
            if (balanceSheetSaldo != incomeStaementSaldo)
            {
            	return new GeneralLedgerValidationStepResult() 
                {
                    Message = LocalizableMessageTranslator.Translate(GetErrorMessage(balanceSheetSaldo, incomeStaementSaldo)),
                    Status = GeneralLedgerValidationStepStatus.Error,
                    ShowDetails = () => ShowDetails(chartOfAccountsId, balanceSheetSaldo, incomeStaementSaldo, companyId, start, end, parentBI)
                };
			}
            else
            {
                return new GeneralLedgerValidationStepResult() 
                {
                    Message = LocalizableMessageTranslator.Translate(GetSuccessMessage(balanceSheetSaldo)),
                    Status = GeneralLedgerValidationStepStatus.Ok
                };
            }
        }

        private LocalizableMessage GetErrorMessage(decimal balanceSheetEarnings, decimal incomeStatementEarnings)
        {
            // With $, the doubled braces produce literal {balanceSheetEarnings} and
            // {incomeStatementEarnings} placeholders, which the SetDecimal calls below fill by
            // name.
            string defaultMessage = $"The result of the Balance Sheet and the result of the Income statement are different:\r\nBalance Sheet: [{{balanceSheetEarnings}}]\r\nIncome statement: [{{incomeStatementEarnings}}]";
            LocalizableMessage message = new LocalizableMessage("ErrorBalanceIncomeEarningsValidation", defaultMessage);
            message.SetDecimal("balanceSheetEarnings", balanceSheetEarnings);
            message.SetDecimal("incomeStatementEarnings", incomeStatementEarnings);
            return message;
        }

        private LocalizableMessage GetSuccessMessage(decimal earnings)
        {
            // Same literal-placeholder pattern; only one figure is reported because both sums are
            // equal on this path.
            string defaultMessage = $"Result of the Evaluation 'Balance Sheet' = Result of the Evaluation 'Income statement'. Earnings: [{{earnings}}]";
            LocalizableMessage message = new LocalizableMessage("SuccessBalanceIncomeEarningsValidation", defaultMessage);
            message.SetDecimal("earnings", earnings);
            return message;
        }
		
        private Table LoadData(long companyId, long chartOfAccountsId, DateTime start, DateTime end)
        {
            // The upper bound is the day after end and the query uses <, so the whole end day is
            // included: start 1 Jan and end 31 Jan admit documents dated from 1 Jan up to, but not
            // including, 1 Feb.
            string timeStamp1 = BusinessProperty.GetTimeStamp(start, DateFormat.GeneralDate);
            string timeStamp2 = BusinessProperty.GetTimeStamp(end.AddDays(1), DateFormat.GeneralDate);

            // Per-account sums of released items for the company and period are joined onto the
            // chart's entry, grouping and formula nodes; FinancialAccount_Saldo sums AmountFAC and
            // FinancialAccount_Saldo_BC sums AmountCC. Nodes with no postings get a NULL sum, fail
            // the <> 0 test and drop out along with zero sums.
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

            return portal.GetTableNoCacheUpdate(sql);
        }

        /// <summary>
        /// Runs for any period.
        /// </summary>
        public bool IsApplicable(DateTime start, DateTime end) => true;

        private void ShowDetails(long chartOfAccountsId, decimal balanceSheetSaldo, decimal incomeStatementSaldo, long companyId, DateTime startDate, DateTime endDate, BusinessItem parentBI)
        {
            // Returns without opening anything when the sums match; ExecuteStep attaches this
            // method only on the unequal path.
            if (balanceSheetSaldo == incomeStatementSaldo)
                return;

            // The detail item is created under parentBI and gets its inputs through Runtime_
            // properties set before Show.
            BusinessItem bi = parentBI.CreateItem(Objects.ChartOfAccountsMissingFinancialAccounts.Guid);
            bi.Properties["Runtime_AccountChart_Dimension_ID"].Value = chartOfAccountsId;
            bi.Properties["Runtime_BalanceSheetSaldo"].Value = balanceSheetSaldo;
            bi.Properties["Runtime_IncomeStatementSaldo"].Value = incomeStatementSaldo;
            bi.Properties["Runtime_CompanyID"].Value = companyId;
            bi.Properties["Runtime_StartDate"].Value = startDate;
            bi.Properties["Runtime_EndDate"].Value = endDate;
            bi.Show();
        }
    }
}
