/*
 * Rolls account balances up a hierarchical account-structure table in place and fills the columns
 * a balance report reads. CalculateGroupedSaldo is the only public entry. It builds level and
 * structure-code data, adds result columns, and tags each row with a report type taken from its
 * own or its nearest ancestor's type dimension. It then sign-adjusts account rows by dimension
 * ratios from the portal cache, sums children into parents from the deepest level up, and finally
 * overwrites formula rows with evaluated values. All steps work on the same table and on the
 * column names held in the constants.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Nortavex.BW2Client.Extensions;
using Nortavex.Diagnostics.Extensions;
using Nortavex.Business.MathEvaluator;

namespace Nortavex.Business.Finance.GeneralLedger
{
    public class AccountBalanceReportHelper
    {
        /// <summary>
        /// Key for every row lookup; the parent column holds values of this same column, which is
        /// how each upward walk finds the parent row.
        /// </summary>
        private const string IdColumn = "FinancialAccountStructure_ID";
        private const string HierarchicalChildColumn = "FinancialAccountStructure_ID";
        /// <summary>
        /// FillGroupedSaldo stops its upward walk when this is 0; the other walks stop when the
        /// parent row is not found.
        /// </summary>
        private const string HierarchicalParentColumn = "FinancialAccountStructure_Parent_FinancialAccountStructure_ID";
        private const string HierarchicalLocalOrderColumn = "FinancialAccountStructure_NodeOrder";
        /// <summary>
        /// Errors caught in FillReportType and FillFormulas are logged here and not rethrown.
        /// </summary>
        private static readonly TraceSource ts = new TraceSource("Business.Financials.GeneralLedger");
        private readonly Portal portal;

        public AccountBalanceReportHelper(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Order matters: AddColumns must come before the steps that write its columns,
        /// FillGroupedSaldo reads BW2Level and Structure_Code, and FillFormulas overwrites formula
        /// rows only after parents have been summed.
        /// </summary>
        public void CalculateGroupedSaldo(Table tb, AccountBalanceReportType accountBalanceReportTypeForSystemAccounts)
        {
            this.CreateLevelOrderStructure(tb);
            this.AddColumns(tb);
            this.FillReportType(tb, accountBalanceReportTypeForSystemAccounts);
            this.FillGroupedSaldo(tb);
            this.FillFormulas(tb);
        }

        /// <summary>
        /// BW2Level and Structure_Code, which later steps read, are not set anywhere else in this
        /// class.
        /// </summary>
        private void CreateLevelOrderStructure(Table tb)
        {
            TableUtilities.UpdateLevelOrder(tb, IdColumn, HierarchicalParentColumn);
            TableUtilities.UpdateWBSCode(tb, IdColumn, HierarchicalParentColumn, HierarchicalLocalOrderColumn);
        }

        /// <summary>
        /// Adds only missing columns, so a second call changes nothing; the previous-period total
        /// exists only when the source previous-period balance does, and later writes check for it.
        /// </summary>
        private void AddColumns(Table tb)
        {
            if (!tb.Columns["Structure_Code_MaxParent"]) tb.Columns.Add("Structure_Code_MaxParent", DataTypeEnum.tString);
            if (!tb.Columns["Report_Type"]) tb.Columns.Add("Report_Type", DataTypeEnum.tInteger);
            if (!tb.Columns["Balance_Total_Saldo"]) tb.Columns.Add("Balance_Total_Saldo", DataTypeEnum.tDecimal);
            if (!tb.Columns["Balance_Total_SaldoFAC"]) tb.Columns.Add("Balance_Total_SaldoFAC", DataTypeEnum.tDecimal);
            if (tb.Columns["FinancialAccount_Saldo_BC_Prev"])
            {
                if (!tb.Columns["Balance_Total_Saldo_Prev"]) tb.Columns.Add("Balance_Total_Saldo_Prev", DataTypeEnum.tDecimal);
            }
        }

        /// <summary>
        /// Rows with id -1 use their own account type dimension; all others resolve it through the
        /// hierarchy. An exception is logged and swallowed, so the failing row and every row after
        /// it are left as they were.
        /// </summary>
        private void FillReportType(Table tb, AccountBalanceReportType accountBalanceReportTypeForSystemAccounts)
        {
            try
            {
                for (var i = 0; i <= tb.RowCount - 1; i++)
                {

                    long accountTypeDimensionId = 0;
                    if (tb.GetValueAsInt64(i, IdColumn) == -1)
                    {
                        accountTypeDimensionId = tb.GetValueAsInt64(i, "FinancialAccount_Type_Dimension_ID");
                    }
                    else
                    {
                        accountTypeDimensionId = this.GetAccountTypeDimensionId(tb, tb.GetValueAsInt64(i, IdColumn));
                    }
                    tb.SetValue(i, "Report_Type", this.GetAccountBalanceReportType(accountTypeDimensionId, accountBalanceReportTypeForSystemAccounts));
                }
            }
            catch(Exception e)
            {
                ts.Error1(e, "Failed so fill report type");
            }
        }

        /// <summary>
        /// Asset and liability give BalanceSheet, revenue and expense give IncomeStatement, system
        /// accounts take the caller's choice, and anything else, including 0 when no dimension was
        /// found, gives None.
        /// </summary>
        private AccountBalanceReportType GetAccountBalanceReportType(long accountTypeDimensionId, AccountBalanceReportType accountBalanceReportTypeForSystemAccounts)
        {
            if (accountTypeDimensionId == Constants.Finance.Dimensions.FinancialAccountTypeAsset.Id ||
                accountTypeDimensionId == Constants.Finance.Dimensions.FinancialAccountTypeLiability.Id) return AccountBalanceReportType.BalanceSheet;
            if (accountTypeDimensionId == Constants.Finance.Dimensions.FinancialAccountTypeRevenue.Id ||
                accountTypeDimensionId == Constants.Finance.Dimensions.FinancialAccountTypeExpense.Id) return AccountBalanceReportType.IncomeStatement;
            if (accountTypeDimensionId == Constants.Finance.Dimensions.FinancialAccountTypeSystem.Id) return accountBalanceReportTypeForSystemAccounts;
            return AccountBalanceReportType.None;
        }

        /// <summary>
        /// The node's structure type wins, then its account type, and only when both are 0 does it
        /// recurse to the parent. Example: an account row with both 0 under a group typed as asset
        /// returns the asset id after one step; a node with no parent row in the table returns 0.
        /// </summary>
        private long GetAccountTypeDimensionId(Table t, long fasId)
        {
            var rowIndex = t.GetRowIndex(fasId, IdColumn);

            var dimensionId = t.GetValueAsInt64(rowIndex, "FinancialAccountStructure_Type_Dimension_ID");
            if (dimensionId != 0)
            {
                return dimensionId;
            }

            dimensionId = t.GetValueAsInt64(rowIndex, "FinancialAccount_Type_Dimension_ID");
            if (dimensionId != 0)
            {
                return dimensionId;
            }

            // This finds the row of the current node's parent, so the recursion walks upward.
            var parentRowIndex = t.GetRowIndex(t.GetValueAsInt64(rowIndex, HierarchicalParentColumn), IdColumn);
            if (parentRowIndex == -1)
            {
                return 0;
            }

            return this.GetAccountTypeDimensionId(t, t.GetValueAsInt64(parentRowIndex, IdColumn));
        }

        /// <summary>
        /// The first pass handles only rows that carry an account type dimension and writes their
        /// Balance_Total columns. The second pass rolls Saldo_BC, the previous-period value and
        /// percent change from children into parents. An empty table returns before Max, which
        /// would throw on an empty sequence.
        /// </summary>
        private void FillGroupedSaldo(Table tb)
        {
            if (tb.RowCount == 0)
            {
                return;
            }

            var maxLevel = tb.GetTableRows().Select(r => r.AsInt32("BW2Level")).Max();
            tb.Filters.Clear();

            for (var i = 0; i < tb.RowCount; i++)
            {
                var dimensionId = tb.GetValueAsInt64(i, "FinancialAccount_Type_Dimension_ID");
                if (dimensionId != 0)
                {
                    var parentStructCodeId = tb.GetValueAsInt64(i, HierarchicalParentColumn);
                    var dimensionRatio = this.portal.Cache.GetItemDecimal(dimensionId, "[{Dimension_CustomMoney01}]");
                    decimal multiplicator = 1;

                    // Each ancestor whose structure type has a ratio different from the running
                    // one flips the sign and becomes the dimension used below. With an account
                    // ratio of 1, a group at -1 gives multiplicator -1 and ratio -1; a higher
                    // group at -1 then changes nothing, while one at 1 would flip back.
                    while (parentStructCodeId != 0)
                    {
                        var rowIndex = tb.GetRowIndex(parentStructCodeId, IdColumn);
                        if (rowIndex < 0)
                        {
                            break; // parent entry not in query result set
                        }

                        var elementDimensionId = tb.GetValueAsInt64(rowIndex, "FinancialAccountStructure_Type_Dimension_ID");
                        if (elementDimensionId != 0 && this.portal.Cache.GetItemDecimal(elementDimensionId, "[{Dimension_CustomMoney01}]") != dimensionRatio)
                        {
                            multiplicator *= -1;
                            dimensionRatio = -dimensionRatio;
                            dimensionId = elementDimensionId;
                        }

                        parentStructCodeId = tb.GetValueAsInt64(rowIndex, HierarchicalParentColumn);
                    }

                    // An odd number of flips negates the source balances in place, so the roll-up
                    // below sums sign-adjusted values; only columns the table has are touched.
                    if (multiplicator < 0)
                    {
                        var negativeColumns = new string[] { "FinancialAccount_Saldo", "FinancialAccount_Saldo_BC", "FinancialAccount_Saldo_BC_Prev" };
                        for (var columnIndex = 0; columnIndex <= negativeColumns.GetUpperBound(0); columnIndex++)
                        {
                            var columnName = negativeColumns[columnIndex];
                            if (tb.Columns[columnName])
                            {
                                tb.SetValue(i, columnName, -tb.GetValueAsDecimal(i, columnName));
                            }
                        }
                    }

                    // CustomMoney02 of the final dimension, which is the account's own or the last
                    // flipping ancestor's, can negate the ratio once more. Example: ratio 1 and
                    // CustomMoney02 -1 give a Balance_Total_Saldo of -1 × Saldo_BC.
                    var previousRatio = this.portal.Cache.GetItemDecimal(dimensionId, "[{Dimension_CustomMoney02}]");
                    if (dimensionRatio != previousRatio)
                    {
                        dimensionRatio = -dimensionRatio;
                    }

                    // These read balances after the in-place negation, so both signs compound:
                    // after one flip with ratio -1, an original 100 stored as -100 gives a total
                    // of 100.
                    tb.SetValue(i, "Balance_Total_Saldo", dimensionRatio * tb.GetValueAsDecimal(i, "FinancialAccount_Saldo_BC"));
                    tb.SetValue(i, "Balance_Total_SaldoFAC", dimensionRatio * tb.GetValueAsDecimal(i, "FinancialAccount_Saldo"));
                    if (tb.Columns["Balance_Total_Saldo_Prev"])
                    {
                        tb.SetValue(i, "Balance_Total_Saldo_Prev", dimensionRatio * tb.GetValueAsDecimal(i, "FinancialAccount_Saldo_BC_Prev"));
                    }
                }
            }

            // Goes from the second-deepest level up to 1, so each parent sums children that are
            // already rolled up. Rows at maxLevel are never parents here; they get
            // Structure_Code_MaxParent from their parent's GetParentSaldo call.
            for (var level = maxLevel - 1; level >= 1; level--)
            {
                for (var iRow = 0; iRow <= tb.RowCount - 1; iRow++)
                {
                    if (tb.GetValueAsInt32(iRow, "BW2Level") == level)
                    {
                        var id = tb.GetValueAsInt64(iRow, IdColumn);
                        decimal saldo = 0, bcsaldo = 0, bcsaldoPrev = 0, percentchange = 0;
                        string MaxParentStructureCode;
                        // A level-1 row is its own top ancestor.
                        if (level > 1)
                        {
                            MaxParentStructureCode = this.GetMaxParentStructureCode(tb, id, IdColumn, HierarchicalParentColumn);
                        }
                        else
                        {
                            MaxParentStructureCode = tb.GetValueAsString(iRow, "Structure_Code");
                        }

                        var parentSaldo = this.GetParentSaldo(tb, id, level + 1, MaxParentStructureCode);
                        saldo += parentSaldo.Item1;
                        bcsaldo += parentSaldo.Item2;
                        bcsaldoPrev += parentSaldo.Item3;
                        percentchange = parentSaldo.Item4;
                        tb.SetValue(iRow, "Structure_Code_MaxParent", MaxParentStructureCode);

                        // Zero sums are not written, so a node whose children total 0, or that has
                        // no children, keeps its own value.
                        if (bcsaldo != 0)
                        {
                            tb.SetValue(iRow, "FinancialAccount_Saldo_BC", bcsaldo);
                        }

                        if (tb.Columns["FinancialAccount_Saldo_BC_Prev"] && bcsaldoPrev != 0)
                        {
                            tb.SetValue(iRow, "FinancialAccount_Saldo_BC_Prev", bcsaldoPrev);
                        }

                        if (tb.Columns["FinancialAccount_PercentChange"] && percentchange != 0)
                        {
                            tb.SetValue(iRow, "FinancialAccount_PercentChange", percentchange);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Takes level - 1 parent steps from the row. For a level-3 row, the parent id is read
        /// first, the first step lands on the level-2 row, and the second on the level-1 row, whose
        /// Structure_Code is returned. Returns empty if the start row or any parent row is missing,
        /// or if the level is below 2.
        /// </summary>
        private string GetMaxParentStructureCode(Table tb, long id, string childColumn, string parentColumn)
        {
            var row = tb.GetRowIndex(id, childColumn);
            if (row < 0)
            {
                return string.Empty;
            }

            var level = tb.GetValueAsInt32(row, "BW2Level");
            if (level < 2)
            {
                return string.Empty;
            }

            var parent = 0L;
            parent = tb.GetValueAsInt64(row, parentColumn);
            for (var l = 0; l < level - 1; l++)
            {
                row = tb.GetRowIndex(parent, childColumn);
                if (row < 0)
                {
                    return string.Empty;
                }

                parent = tb.GetValueAsInt64(row, parentColumn);
            }

            return tb.GetValueAsString(row, "Structure_Code");
        }

        /// <summary>
        /// Sums the direct children, meaning rows whose parent is id and whose BW2Level is
        /// levelChild, and stamps each of them with the top-ancestor code. Returns zeros when there
        /// are none.
        /// </summary>
        private (decimal, decimal, decimal, decimal) GetParentSaldo(Table tb, long id, int levelChild, string maxParentStructureCode)
        {
            var saldo = 0.0M;
            var bcsaldo = 0.0M;
            var bcsaldoPrev = 0.0M;
            var percentChange = 0.0M;
            for (var row = 0; row < tb.RowCount; row++)
            {
                if (tb.GetValueAsInt64(row, HierarchicalParentColumn) == id && tb.GetValueAsInt32(row, "BW2Level") == levelChild)
                {
                    saldo += tb.GetValueAsDecimal(row, "FinancialAccount_Saldo");
                    bcsaldo += tb.GetValueAsDecimal(row, "FinancialAccount_Saldo_BC");
                    if (tb.Columns["FinancialAccount_Saldo_BC_Prev"])
                    {
                        bcsaldoPrev += tb.GetValueAsDecimal(row, "FinancialAccount_Saldo_BC_Prev");
                    }

                    if (tb.Columns["FinancialAccount_PercentChange"])
                    {
                        // This is recomputed after each child from the running totals, so the
                        // returned value reflects the summed balances, not the last child alone.
                        percentChange = this.GetPercentChange(bcsaldoPrev, bcsaldo);
                    }

                    tb.SetValue(row, "Structure_Code_MaxParent", maxParentStructureCode);
                }
            }

            return (saldo, bcsaldo, bcsaldoPrev, percentChange);
        }

        /// <summary>
        /// Rounded to two places with Math.Round's default to-even midpoint rule. With previous 200
        /// and actual 250, 250 × 100 / 200 − 100 gives 25.00. A previous value of 0 gives 0.
        /// </summary>
        private decimal GetPercentChange(decimal amountPrevious, decimal amountActual)
        {
            var result = 0.0M;
            if (amountPrevious != 0)
            {
                result = Math.Round(((amountActual * 100) / amountPrevious) - 100, 2);
            }

            return result;
        }

        /// <summary>
        /// A formula row's structure id serves as its Formula_ID. Any exception, such as a
        /// duplicate id in evaluationRows, is logged and leaves the remaining rows unfilled.
        /// </summary>
        private void FillFormulas(Table tb)
        {
            try
            {
                var formulaIds = new System.Collections.Generic.List<long>();
                for (var iRow = 0; iRow < tb.RowCount; iRow++)
                {
                    var financialAccountBoId = tb.GetValueAsInt64(iRow, "FinancialAccountStructure_BOID");
                    if (financialAccountBoId == Constants.Finance.Objects.GeneralLedgerFormula.Id)
                    {
                        formulaIds.Add(tb.GetValueAsInt64(iRow, "FinancialAccountStructure_ID"));
                    }
                }

                if (formulaIds.Count == 0)
                {
                    return;
                }

                var columnMappings = new Dictionary<string, string>()
                        {
                        { "SaldoBC", "FinancialAccount_Saldo_BC" },
                        { "Saldo_BC", "FinancialAccount_Saldo_BC" }   // to support legacy formulas that have incorrect name for variable
                    };
                var evaluator = new ExpressionEvaluator(CultureInfo.InvariantCulture, columnMappings, "FinAccIDLong", false, "FinancialAccount_Saldo_BC");
                // The IN list is never empty here, because the method has already returned when
                // there are no ids.
                var formulas = Portal.CurrentInstance.GetTable($"SELECT Formula_ID, Formula_Expression FROM terpFormulas WHERE Formula_ID IN ({string.Join(",", formulaIds.ToArray())})");
                if (formulas != null)
                {
                    var evaluationRows = new Dictionary<long, string>();

                    for (var iRow = 0; iRow < formulas.RowCount; iRow++)
                    {
                        var expression = formulas.GetValueAsString(iRow, "Formula_Expression");
                        var formulaId = formulas.GetValueAsInt64(iRow, "Formula_ID");

                        evaluationRows.Add(formulaId, expression);
                    }

                    var evaluatedFormulas = evaluator.Evaluate(evaluationRows, tb);

                    for (var iRow = 0; iRow < tb.RowCount; iRow++)
                    {
                        var financialAccountBoId = tb.GetValueAsInt64(iRow, "FinancialAccountStructure_BOID");
                        if (financialAccountBoId == Constants.Finance.Objects.GeneralLedgerFormula.Id)
                        {
                            var formulaId = tb.GetValueAsInt64(iRow, "FinancialAccountStructure_ID");
                            var formulaResult = evaluatedFormulas[formulaId];

                            tb.SetValue(iRow, "FinancialAccount_Saldo_BC", formulaResult);
                            tb.SetValue(iRow, "Translated_FinancialAccountStructure_FinancialAccount_ID", tb.GetValue(iRow, "Translated_FinancialAccountStructure_ID"));
                        }
                    }
                }
            }
            catch (System.Exception e)
            {
                ts.Error1(e, "Failed to fill account balance formula values.");
            }
        }
    }
}
