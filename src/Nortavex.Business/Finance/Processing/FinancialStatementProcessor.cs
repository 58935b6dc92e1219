/*
 * Processes the open rows of one statement, links batch rows to related statements and then
 * refreshes the statement's status. ProcessMessage loads the rows through the shared loader and
 * sends plain items to AutomaticProcessor and batch items to LinkBatchItem. It gathers one result
 * per handled row and reports progress every tenth row. It then always runs the related-batch
 * linking and the status update. Each of these later steps gets its commands from a builder over
 * the same loader and runs them through a new Executor on the portal.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using Nortavex.Business.Finance.Processing.Builders;
using Nortavex.Business.Finance.Processing.CommandHandlers;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;
using Nortavex.ObjectModel;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Business.Finance.Processing
{
    public class FinancialStatementProcessor : IFinancialStatementProcessor
    {
        public FinancialStatementProcessor(Portal portal)
        {
            Portal = portal;
            Loader = new PrimeDataLoader(portal);
        }

        private Portal Portal { get; }
        private IDataLoader Loader { get; }

        public event EventHandler<ProgressEventArgs> OnProgressChanged;

        public FinancialStatementProcessingResult ProcessMessage(ItemUniqueId statementUniqueId)
        {
            var result = new FinancialStatementProcessingResult(statementUniqueId);
            // Only rows in Open status are kept, so rows in any other status are left untouched by
            // this run.
            var rows = Loader.LoadStatementRows(statementUniqueId.Id).Where(i => i.Status == FinancialStatementItemStatus.Open).ToList();

            // With no open rows, the text lookup and processor creation are skipped, but the
            // linking and status update below still run.
            if (rows.Any())
            {
                var statementText = Nortavex.ContainerFactory.GetItem<IBusinessItemTextService>()
                    .GetText(statementUniqueId.Id, ItemCacheFormat.Long);
                var processor = new AutomaticProcessor(Portal);

                var progress = 0;
                foreach (var row in rows)
                {
                    progress++;

                    // A row that matches neither pattern adds no result, but it still advances the
                    // progress counter.
                    switch (row)
                    {
                        case FinancialStatementItem item:
                            result.Add(processor.Process(item));
                            break;

                        case FinancialStatementBatchItem batchItem:
                            result.Add(LinkBatchItem(batchItem));
                            break;
                    }

                    // Progress fires at rows 10, 20 and so on. With 25 rows, events report 10/25
                    // and 20/25, and no event marks the last five rows.
                    if (progress % 10 == 0)
                        OnProgressChanged?.Invoke(this, new ProgressEventArgs(progress, rows.Count, $"Statement [{statementText}]: line #{progress}"));
                }
            }

            // This runs on every call, even when no row was open, so links and the statement
            // status are recomputed each time.
            LinkRelatedBatchItems(statementUniqueId);

            UpdateFinancialStatementStatus(statementUniqueId);

            return result;
        }

        public void UpdateFinancialStatementStatus(ItemUniqueId statementUniqueId)
        {
            var commands = new UpdateFinancialStatementStatusBuilder(Loader, statementUniqueId.Id)
                    .Build()
                    .ToList();

            var executor = new Executor(Portal, true);
            executor.ExecuteCommands(commands);
        }
        public void UpdateBatchItemStatus(ItemUniqueId statementUniqueId)
        {
            var commands = new UpdateFinancialStatementBatchItemStatusBuilder(Loader, statementUniqueId.Id)
                    .Build()
                    .ToList();

            var executor = new Executor(Portal, true);
            executor.ExecuteCommands(commands);
        }

        /// <summary>
        /// Links only batch rows that have no related statement yet (related id 0) and that carry a
        /// message id, and then runs the related-batch linking for the whole statement.
        /// </summary>
        public void LinkBatchItems(ItemUniqueId statementUniqueId)
        {
            var rows = Loader.LoadStatementRows(statementUniqueId.Id);

            // ToList fixes the candidate set before linking, so the executed commands cannot
            // change what is being iterated.
            foreach (var item in rows.Select(i => i as FinancialStatementBatchItem).Where(i => i != null && i.RelatedFinancialStatementUniqueId.Id == 0 && !string.IsNullOrEmpty(i.MessageId)).ToList())
                LinkBatchItem(item);

            LinkRelatedBatchItems(statementUniqueId);
        }

        private FinancialStatementItemProcessingResult LinkBatchItem(FinancialStatementBatchItem item)
        {
            // The result carries the row id even when no link builder exists, so the caller still
            // gets an entry for the row, with no command results.
            var processingResult = new FinancialStatementItemProcessingResult { StatementItemUniqueId = item.UniqueId };

            // A null builder means no link can be made for this row with its bank account, and the
            // method returns the empty result.
            var linkBuilder = LinkFinancialStatementBatchItemBuilder.TryCreate(Loader, item, item.BankAccount.Id);
            if (linkBuilder == null)
                return processingResult;

            var linkCommand = linkBuilder.Build();

            var executor = new Executor(Portal, true);
            processingResult.CommandResults.AddRange(executor.ExecuteCommands(new CommandCollection[] { new CommandCollection(linkCommand) }));

            return processingResult;
        }

        private void LinkRelatedBatchItems(ItemUniqueId statementUniqueId)
        {
            // A null builder means there is nothing to link for this statement, and no executor is
            // created.
            var linkFinancialStatementBuilder = LinkBatchItemFinancialStatementBuilder.TryCreate(Loader, statementUniqueId);

            if (linkFinancialStatementBuilder == null)
                return;

            var linkFinancialStatementCommands = linkFinancialStatementBuilder.Build();

            var executor = new Executor(Portal, true);
            executor.ExecuteCommands(new CommandCollection[] { new CommandCollection(linkFinancialStatementCommands) });
        }
    }
}
