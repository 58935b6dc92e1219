/*
 * Checks that every financial account flagged by a given classification column has a zero balance
 * for a company and period; subclasses supply that column name, the step id, the translation keys
 * and the messages. ExecuteStep first builds an IN list of the flagged accounts and returns an
 * Error result when there are none. It then loads per-account sums restricted to that list, passes
 * the table to AccountBalanceReportHelper and collects rows whose FinancialAccount_Saldo is not
 * zero. Any such row gives an Error whose ShowDetails delegate opens a grid of account, currency
 * and balance; otherwise the result is Ok.
 */
using Nortavex.Business;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.Finance;
using Nortavex.Business.Finance.GeneralLedger;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Business.Finance.GeneralLedgerValidation
{
    public abstract class FinancialAccountsBalanceValidatorBase : IGeneralLedgerValidationStep
    {
    	protected readonly Portal portal;

        protected FinancialAccountsBalanceValidatorBase(Portal portal)
        {
            this.portal = portal;
        }
        
		/// <summary>
		/// Id and both keys call the abstract getters on every access, so they reflect the subclass
		/// overrides.
		/// </summary>
		public long Id => GetId();
    	
    	public string StepCaptionTranslationKey => GetStepCaption();

        public string DescriptionTranslationKey => GetDescriptionTranslationKey();
        
        /// <summary>
        /// A column name spliced unquoted into the classification query; it must name a column of
        /// the classifications table whose value 1 marks an account for this check.
        /// </summary>
        private string AccountTypeProperty => GetAccountTypeProperty();

        public GeneralLedgerValidationStepResult ExecuteStep(long companyId, long chartOfAccountsId, DateTime start, DateTime end, BusinessItem parentBI)
        {
            Table balanceTable = LoadData(companyId, chartOfAccountsId, start, end, parentBI);
            // null here means the chart has no account with the classification flag set, which is
            // distinct from an empty result table.
            if(balanceTable == null)
            {
                return new GeneralLedgerValidationStepResult() 
                { 
                    Message = parentBI.GetCaptionByKey("FinancialAccountNotFound"),
                    Status = GeneralLedgerValidationStepStatus.Error
                };
            }
            
            AccountBalanceReportHelper reportHelper = new AccountBalanceReportHelper(portal);
            // Passes BalanceSheet as the report type.
            reportHelper.CalculateGroupedSaldo(balanceTable, AccountBalanceReportType.BalanceSheet);
            
            List<(long financialAccountId, decimal saldo, long currencyId)> nonZeroBalances = new List<(long financialAccountId, decimal saldo, long currencyId)>();
            for(int i=0; i<balanceTable.RowCount; i++)
            {
                // This tests FinancialAccount_Saldo, the AmountFAC sum, while the query filtered
                // on the AmountCC sum, so a row with a zero AmountFAC sum and a nonzero AmountCC
                // sum reaches here and is still skipped.
                decimal saldo = balanceTable.GetValueAsDecimal(i, BusinessClasses.FinancialAccountTempStructureClass.PropertyNames.FinancialAccount_Saldo);
                if(saldo == decimal.Zero)
                    continue;
                long financialAccountId = balanceTable.GetValueAsInt64(i, BusinessClasses.FinancialAccountTempStructureClass.PropertyNames.FinancialAccountStructure_FinancialAccount_ID);
                long currencyId = balanceTable.GetValueAsInt64(i, BusinessClasses.FinancialAccountTempStructureClass.PropertyNames.FinancialAccount_Currency_ID);
                nonZeroBalances.Add((financialAccountId, saldo, currencyId));
            }

			// One nonzero account is enough to fail the step; the details table is built now and
			// captured by the delegate.
			if (nonZeroBalances.Any())
            {
                Table tb = CreateDetailsTable(nonZeroBalances);
                
            	return new GeneralLedgerValidationStepResult() 
                { 
                    Message = LocalizableMessageTranslator.Translate(GetErrorMessage()),
                    Status = GeneralLedgerValidationStepStatus.Error,
                    ShowDetails = () => ShowDetails(tb)
                };
			}
            else
            {
                return new GeneralLedgerValidationStepResult() 
                { 
                    Message = LocalizableMessageTranslator.Translate(GetSuccessMessage()),
                    Status = GeneralLedgerValidationStepStatus.Ok
                };
            }
        }

        private Table LoadData(long companyId, long chartOfAccountsId, DateTime start, DateTime end, BusinessItem parentBi)
        {
		    // The {8} slot of the main query needs a non-empty condition, so a missing restriction
		    // stops here before any balance query runs.
		    string vatAccountsRestrictionSql = GetValidatorFinancialAccountsRestrictionSql(chartOfAccountsId);

            if(string.IsNullOrEmpty(vatAccountsRestrictionSql))
                return null;
            
            // end.AddDays(1) with < includes the whole end day: end 31 Jan admits documents dated
            // before 1 Feb.
            string timeStamp1 = BusinessProperty.GetTimeStamp(start, Microsoft.VisualBasic.DateFormat.GeneralDate);
            string timeStamp2 = BusinessProperty.GetTimeStamp(end.AddDays(1), Microsoft.VisualBasic.DateFormat.GeneralDate);

            // Per-account sums of released items, limited by the account restriction in {8}; nodes
            // without postings in the period have a NULL sum and fail the <> 0 test.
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
FROM terpFinancialAccountsStructures 
LEFT OUTER JOIN terpFinancialAccounts ON FinancialAccountStructure_FinancialAccount_ID=FinancialAccount_ID 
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
AND ( FinancialAccount_Saldo_BC <> 0 )
AND ({8})"
	, timeStamp1
    , timeStamp2
    , companyId
    , Nortavex.Business.Constants.Finance.Dimensions.FinancialDocumentStatusReleased.Id
    , chartOfAccountsId
    , Nortavex.Business.Constants.Finance.Objects.GeneralLedgerEntry.Id
    , Nortavex.Business.Constants.Finance.Objects.GeneralLedgerGrouping.Id
    , Nortavex.Business.Constants.Finance.Objects.GeneralLedgerFormula.Id
    , vatAccountsRestrictionSql);

            return portal.GetTableNoCacheUpdate(sql);
        }

        /// <returns>Restriction for financial accounts: 'FinancialAccount_ID IN (1, 2, 3, 4)' or null if no accounts eligible</returns>
        private string GetValidatorFinancialAccountsRestrictionSql(long chartOfAccountsId)
        {
            // Matches classification rows to structure rows by FinancialAccountClassification_ID =
            // FinancialAccountStructure_ID and keeps, within this chart, those whose flag column
            // equals 1.
            string sql = string.Format(@"SELECT FinancialAccountStructure_FinancialAccount_ID
            FROM terpFinancialAccountsStructures
            JOIN terpFinancialAccountsClassifications ON FinancialAccountClassification_ID = FinancialAccountStructure_ID
            WHERE {0} = 1
            AND FinancialAccountStructure_AccountChart_Dimension_ID={1}", 
                AccountTypeProperty,
                chartOfAccountsId);
            
            List<long> financialAccountIds = portal
                .GetTableNoCacheUpdate(sql)
                .GetTableRows()
                .Select(c => c.AsInt64(BusinessClasses.FinancialAccountTempStructureClass.PropertyNames.FinancialAccountStructure_FinancialAccount_ID))
                .ToList();

			if (financialAccountIds.Count == 0)
				return null;

			// Example: ids 12 and 15 give "FinancialAccount_ID IN (12, 15)"; repeated ids are kept
			// as they are.
			return "FinancialAccount_ID IN (" + string.Join(", ", financialAccountIds) + ")";
        }

        /// <summary>
        /// Each subclass implements these members; GetAccountTypeProperty's result goes into SQL
        /// unquoted.
        /// </summary>
        protected abstract long GetId();
        
        protected abstract string GetStepCaption();

        protected abstract string GetDescriptionTranslationKey();

        protected abstract string GetAccountTypeProperty();

        protected abstract string GetResultFormCaptionKey();

        protected abstract LocalizableMessage GetErrorMessage();

        protected abstract LocalizableMessage GetSuccessMessage();

        public bool IsApplicable(DateTime start, DateTime end) => true;

        public void ShowDetails(Table nonZeroBalances)
        {
            // Every subclass opens the grid under the same object Guid; only the caption key
            // varies, and it is set after Show.
            ValidationResultGridView form = portal.CreateTypedItem<ValidationResultGridView>(Objects.VatAndSystemFinancialAccountBalances.Guid);
            form.Details = nonZeroBalances;
            form.Show();
            form.Host.CaptionKey = GetResultFormCaptionKey();
        }

        private Table CreateDetailsTable(List<(long financialAccountId, decimal saldo, long currencyId)> nonZeroBalances)
        {
            Table tb = new Table();
            tb.Columns.Add("FinancialAccount_ID", DataTypeEnum.tLong);
            tb.Columns.Add("FinancialAccount_Currency_ID", DataTypeEnum.tLong);
            tb.Columns.Add("FinancialAccount_Saldo", DataTypeEnum.tDecimal);
            
            // Rows keep the order in which ExecuteStep found them in balanceTable.
            nonZeroBalances.ForEach(x => AddTableRow(tb, x));
            return tb;
        }

        private void AddTableRow(Table tb, (long financialAccountId, decimal saldo, long currencyId) nonZeroBalance)
        {
            // Adds one empty row, then writes into the last index: for the second balance RowCount
            // is 2, so the values go to row 1.
            tb.Rows.Add(1);
            tb.SetValue(tb.RowCount - 1, "FinancialAccount_ID", nonZeroBalance.financialAccountId);
            tb.SetValue(tb.RowCount - 1, "FinancialAccount_Currency_ID", nonZeroBalance.currencyId);
            tb.SetValue(tb.RowCount - 1, "FinancialAccount_Saldo", nonZeroBalance.saldo);
        }
    }
}
