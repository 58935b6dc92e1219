/*
 * Lists the financial accounts that have no structure entry in a chosen chart of accounts,
 * together with their balances from released financial documents of one company over a date range.
 * The caller fills the Runtime_ properties that OnCreate registers. OnLayout then binds the grid
 * and works out the saldo difference, and each refresh of that grid runs GetMissedAccounts to
 * build its table. A toolbar action opens the chart of accounts named by
 * Runtime_AccountChart_Dimension_ID.
 */
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;
using System;
using System.Windows.Forms;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using Nortavex;
using Nortavex.Business.Finance.GeneralLedger;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business;
using static Nortavex.Business.Constants.Finance;
using System.Linq;
using Control = OblaTec.BW2Browser.Forms.Control;

namespace Nortavex.Business.Finance.GeneralLedgerValidation
{
    public class ChartOfAccountsMissingFinancialAccounts : BusinessSuiteBase
    {
        /// <summary>
        /// Key shared by the menu entry created in OnCreate, the toolbar button and the click
        /// handler, so all three must use this constant to stay linked.
        /// </summary>
        private const string OpenChartOfAccountActionKey = "OpenChartOfAccountsAction";
        /// <summary>
        /// Grid looked up by name in OnLayout; control events are matched against it, so it stays
        /// null until layout has run.
        /// </summary>
        private TreeGrid detailTreeGrid;

        protected override void OnCreate() {
            base.OnCreate();
            // Runtime_ properties start at 0 and are expected to be set by whoever opens this item
            // before layout, because OnLayout and the grid query read them.
            Properties.Add("Runtime_AccountChart_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal, 0);
            Properties.Add("Runtime_BalanceSheetSaldo", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, true, PropertyInfo.ContentType.ctNormal, 0);
            Properties.Add("Runtime_IncomeStatementSaldo", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, true, PropertyInfo.ContentType.ctNormal, 0);
            Properties.Add("Runtime_SaldoDifference", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, true, PropertyInfo.ContentType.ctNormal, 0);
            Properties.Add("Runtime_Currency_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal, 0);
            Properties.Add("Runtime_StartDate", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, true, PropertyInfo.ContentType.ctNormal, 0);
            Properties.Add("Runtime_EndDate", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, true, PropertyInfo.ContentType.ctNormal, 0);
            Properties.Add("Runtime_CompanyID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal, 0);
            // The currency defaults to the base currency of the registered currency calculator.
            Properties["Runtime_Currency_ID"].Value = ContainerFactory.GetItem<ICurrencyCalculator>().BaseCurrency.Id;
            Menus.Add(OpenChartOfAccountActionKey, "OpenChartOfAccounts", "AdmStructure", "");
        }

        protected override void OnLayout()
        {
            base.OnLayout();
            detailTreeGrid = (TreeGrid)Host["TGMissingAccountsFromChartOfAccounts"];
            // Computed once at layout from absolute values, so signs do not matter: a balance
            // sheet saldo of -500 and an income statement saldo of 300 give 500 - 300 = 200.
            // Changing the two saldo properties later does not update it.
            Properties["Runtime_SaldoDifference"].Value = Math.Abs(Properties["Runtime_BalanceSheetSaldo"].ValueAsDecimal) - Math.Abs(Properties["Runtime_IncomeStatementSaldo"].ValueAsDecimal);
        }

        protected override void OnFillToolBar()
        {
            base.OnFillToolBar();
            Host.ToolBar.Add(Menus[OpenChartOfAccountActionKey]);
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);

            if (sender == detailTreeGrid)
            {
                // The table is rebuilt only when not entering edit mode; returning after the
                // assignment skips any further handling of the event.
                if (e is TreeGrid.RefreshingData refreshingData && !EnteringEditmode)
                {
                    var data = this.GetMissedAccounts();
                    refreshingData.Table = data;

                    return;
                }
            }
        }

        private Table GetMissedAccounts() {
            // Left-joins each account to its structure row in the selected chart and keeps only
            // rows where none matched, which are the accounts absent from that chart. Item sums
            // come from released documents of the company dated from the start date up to, but not
            // including, the day after the end date, so the whole end day counts; accounts without
            // such items get NULL sums.
            string sqlCode = string.Format(
            @"SELECT FinancialAccount_ID, FinancialAccount_BOID, FinancialAccount_Type_Dimension_ID, FinancialAccount_Special_Dimension_ID, FinancialAccount_Currency_ID, FinancialAccount_Parent_FinancialAccount_ID,
FinancialAccount_NodeOrder, FinancialAccount_Code, FinancialAccount_Priority_Dimension_ID, FinancialAccount_Flag_Dimension_ID, -1 AS FinancialAccountStructure_ID, FinancialAccountStructure_BOID, FinancialAccountStructure_FinancialAccount_ID,
FinancialAccountStructure_AccountChart_Dimension_ID, FinancialAccountStructure_NodeOrder, FinancialAccountStructure_Parent_FinancialAccountStructure_ID, FinancialDocumentItem_FinancialAccount_ID, FinancialAccount_Saldo,
FinancialAccount_Saldo_BC
FROM terpFinancialAccounts 
LEFT JOIN terpFinancialAccountsStructures ON FinancialAccountStructure_FinancialAccount_ID = FinancialAccount_ID AND FinancialAccountStructure_AccountChart_Dimension_ID = {0}
LEFT JOIN (
    SELECT FinancialDocumentItem_FinancialAccount_ID, 
    SUM(FinancialDocumentItem_AmountFAC) As FinancialAccount_Saldo,
    SUM(FinancialDocumentItem_AmountCC) As FinancialAccount_Saldo_BC
    FROM terpFinancialDocumentsItems
    INNER JOIN terpFinancialDocuments ON FinancialDocumentItem_FinancialDocument_ID = FinancialDocument_ID
    WHERE FinancialDocument_Date >= {1}
    AND FinancialDocument_Date < {2}
    AND FinancialDocument_Company_ID = {3}
    AND FinancialDocument_Status_Dimension_ID= {4}
    GROUP BY FinancialDocumentItem_FinancialAccount_ID) di
ON FinancialAccount_ID = FinancialDocumentItem_FinancialAccount_ID
WHERE 
 FinancialAccountStructure_ID IS NULL",
               Properties["Runtime_AccountChart_Dimension_ID"].ValueAsInt64,
               BusinessProperty.GetTimeStamp(Properties["Runtime_StartDate"].ValueAsDateTime, Microsoft.VisualBasic.DateFormat.GeneralDate),
               BusinessProperty.GetTimeStamp(Properties["Runtime_EndDate"].ValueAsDateTime.AddDays(1), Microsoft.VisualBasic.DateFormat.GeneralDate),
               Properties["Runtime_CompanyID"].ValueAsInt64,
               Constants.Finance.Dimensions.FinancialDocumentStatusReleased.Id
           );
            Table missingAccountsTable = Portal.GetTableNoCacheUpdate(sqlCode);
            AccountBalanceReportHelper accountBalanceReportHelper = new AccountBalanceReportHelper(Portal);
            // CalculateGroupedSaldo works on the fetched table; the Report_Type and Balance_Total_
            // columns used below are not selected by the query, so this call must come before the
            // loop.
            accountBalanceReportHelper.CalculateGroupedSaldo(missingAccountsTable, AccountBalanceReportType.None);
            // Collects the ids of rows whose Report_Type is IncomeStatement. Each id appears once,
            // because the item sums are grouped by account and only unmatched structure rows
            // remain.
            var notTotalRowsIds = missingAccountsTable.GetTableRows().Where(r => r.AsInt32("Report_Type") == (int)AccountBalanceReportType.IncomeStatement).Select(r => r.AsInt64("FinancialAccount_ID")).ToList();
            foreach (var id in notTotalRowsIds)
            {
                var index = missingAccountsTable.GetRowIndex(id, "FinancialAccount_ID");
                // Clears both balance total columns for those income statement rows, leaving them
                // blank in the grid.
                missingAccountsTable.SetValue(index, "Balance_Total_Saldo", null);
                missingAccountsTable.SetValue(index, "Balance_Total_SaldoFAC", null);
            }
            return missingAccountsTable;
        }

        protected override void OnMenuItemClick(string Key, MouseButtons button)
        {
            base.OnMenuItemClick(Key, button);

            if (Key == OpenChartOfAccountActionKey)
            {
                // Opens the chart of accounts whose id is held in
                // Runtime_AccountChart_Dimension_ID, in normal style, and shows it.
                OpenItem(Properties["Runtime_AccountChart_Dimension_ID"].ValueAsInt64, Constants.Finance.Objects.ChartOfAccounts.Id, BusinessItem.OpenStyle.Normal).Show();
                return;
            }
        }
    }
}
