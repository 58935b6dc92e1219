/*
 * Fills the base-currency amount CalculatedAmountBAC of financial statement items that still hold
 * 0, then recomputes every statement's totals from those amounts. Items whose currency equals the
 * transaction currency get their Amount copied in one update. The rest are loaded, converted
 * through the currency calculator with their stored transaction rate, and written back 100 per
 * script. The totals update reads the new amounts, so it runs last. Progress goes 0, 20, 20 to 80
 * during the batches, then 100.
 */
using OblaTec.BW2Browser.JobEngine;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using Nortavex.BW2Client.Extensions;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.Job.Finances
{
    public class FinancialStatementAmountBACMigrationJobCommand : JobCommandBase
    {
        private static readonly TraceSource ts = new TraceSource("Business.Financials.Processing");

        /// <summary>
        /// Resolved from the container once per job instance and used only when loading items with
        /// differing currencies.
        /// </summary>
        private ICurrencyCalculator currencyCalculator = ContainerFactory.GetItem<ICurrencyCalculator>();

        public override void OnExecute()
        {
            try
            {
                UpdateJob("Updating financial statement item amounts...", -1, -1, -1, 0, JobNotificationIcon.ID.OK);

                // Covers only equal currencies; the later loader selects only unequal ones, so the
                // two steps never touch the same row.
                MigrateStatementItemsWithoutExchange();

                UpdateJob("Updating financial statement item amounts...", -1, -1, -1, 20, JobNotificationIcon.ID.OK);

                MigrateFinancialStatementItemsWithExchange();

                UpdateJob("Updating financial statement total amounts......", -1, -1, -1, 80, JobNotificationIcon.ID.OK);

                UpdateFinancialStatementTotalAmounts();

                UpdateJob("Financial statement total amounts update finished.", -1, -1, -1, 100, JobNotificationIcon.ID.OK);
            }
            catch (Exception ex)
            {
                // Any failure skips the remaining steps. Rows already written keep their values,
                // and a rerun only picks up items still at 0.
                UpdateJob("Failed", -1, -1, -1, -1, JobNotificationIcon.ID.Error);
                ts.Error1(ex, "Failed to migarte email accounts");
            }
        }

        private void MigrateStatementItemsWithoutExchange()
        {
            using (var script = this.Portal.CreateTransactionalDBScript())
            {
                script.AddSQL(@"UPDATE [terpFinancialStatementsItems] 
SET [FinancialStatementItem_CalculatedAmountBAC] = [FinancialStatementItem_Amount]
WHERE [FinancialStatementItem_CalculatedAmountBAC] = 0 
AND [FinancialStatementItem_Currency_ID] = [FinancialStatementItem_Transaction_Currency_ID]");

                script.Execute();
            }
        }

        private void MigrateFinancialStatementItemsWithExchange()
        {
            var itemsWithExchange = LoadFinancialStatementItems();

            Process(itemsWithExchange);
        }

        private void UpdateFinancialStatementTotalAmounts()
        {
            using (var script = this.Portal.CreateTransactionalDBScript())
            {
                // The sign factor is -type*2+1: CreditDebitType 0 gives +1 and type 1 gives -1, so
                // an item of 50 with type 1 lowers the total by 50. COALESCE sets count and total
                // to 0 for statements without items. The inner join leaves statements without a
                // matching bank account untouched. The currency comes from the financial account
                // and is null when the left join finds none.
                script.AddSQL(@"UPDATE tfs
SET 
tfs.FinancialStatement_TotalAmount=COALESCE(tfsi.TotalAmount, 0), 
tfs.FinancialStatement_TransactionCount=COALESCE(tfsi.TransactionsCount, 0),
tfs.FinancialStatement_BankAccount_Currency_ID=FinancialAccount_Currency_ID
FROM terpFinancialStatements tfs
JOIN terpBankAccounts ON BankAccount_ID = FinancialStatement_BankAccount_ID 
LEFT JOIN terpFinancialAccounts ON FinancialAccount_ID = BankAccount_FinancialAccount_ID
LEFT JOIN(SELECT COUNT(1) AS TransactionsCount,
         SUM((-FinancialStatementItem_CreditDebitType * 2 + 1) * FinancialStatementItem_CalculatedAmountBAC) AS TotalAmount,
         FinancialStatementItem_FinancialStatement_ID FROM terpFinancialStatementsItems
    GROUP BY FinancialStatementItem_FinancialStatement_ID ) tfsi ON tfsi.FinancialStatementItem_FinancialStatement_ID = FinancialStatement_ID");

                script.Execute();
            }
        }

        /// <summary>
        /// Returns (id, converted amount) pairs for items still at 0 whose currencies differ.
        /// ToList runs every conversion and holds all rows in memory before any update is written.
        /// </summary>
        private List<(long, decimal)> LoadFinancialStatementItems()
        {
            var sql = @"SELECT [FinancialStatementItem_ID]
      ,[FinancialStatementItem_Currency_ID]
      ,[FinancialStatementItem_Transaction_Currency_ID]
      ,[FinancialStatementItem_Transaction_CurrencyRate]
      ,[FinancialStatementItem_Amount]
FROM [terpFinancialStatementsItems]
WHERE [FinancialStatementItem_CalculatedAmountBAC] = 0 
AND [FinancialStatementItem_Currency_ID] <> [FinancialStatementItem_Transaction_Currency_ID]";

            var dtStatements = Portal.GetTable(sql);

            var rows = dtStatements.GetTableRows();

            var converted = rows.Select(r =>
            {
                var id = Convert.ToInt64(r["FinancialStatementItem_ID"]);
                var amountBAC = this.currencyCalculator
                                    .ChangeUsingRate(Convert.ToDecimal(r["FinancialStatementItem_Amount"]),
                                                    Convert.ToInt64(r["FinancialStatementItem_Transaction_Currency_ID"]),
                                                    Convert.ToInt64(r["FinancialStatementItem_Currency_ID"]),
                                                    Convert.ToDecimal(r["FinancialStatementItem_Transaction_CurrencyRate"]));

                return (id, amountBAC);
            });

            return converted.ToList();
        }

        /// <summary>
        /// Pages through the items with Take and Skip, writing up to 100 updates per script with
        /// server events and cache updates turned off. Each Skip wraps the previous sequence, so
        /// Any and Take enumerate again from the start of the list.
        /// </summary>
        private void Process(IEnumerable<(long Id, decimal AmountBAC)> items)
        {
            var batchSize = 100;

            var processed = 0;

            var total = items.Count();

            while (items.Any())
            {
                using (var script = this.Portal.CreateTransactionalDBScript())
                {
                    script.SuppressServerEvents = true;
                    script.AutomaticCacheUpdate = false;

                    foreach (var item in items.Take(batchSize))
                    {
                        script.AddSQL(@"UPDATE [terpFinancialStatementsItems] 
SET [FinancialStatementItem_CalculatedAmountBAC] = @1
WHERE [FinancialStatementItem_ID] = @2",
                            item.AmountBAC,
                            item.Id);
                    }

                    script.Execute();
                }

                items = items.Skip(batchSize);

                processed += batchSize;
                // With 250 items, processed goes 100, 200, then 300 capped to 250, giving progress
                // 20+60*100/250 = 44, then 68, then 80. With no items the loop never runs, so
                // total is never a divisor of zero.
                processed = Math.Min(processed, total);

                this.UpdateJob($"Updating financial statement items.... Processed {processed} / {total} items", -1, -1, -1, 20 + 60 * processed / total, JobNotificationIcon.ID.OK);
            }
        }
    }
}
