/*
 * Finds the batch items that share a statement's message id and bank account, and turns each into
 * a command that links it to that statement. The constructor is private, so TryCreate is the only
 * way to get an instance. TryCreate returns null when the statement id is 0 or no batch item
 * matches, so callers must check for null before calling Build.
 */
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Finance.Processing.Builders
{
    public class LinkBatchItemFinancialStatementBuilder
    {
        private FinancialStatement FinancialStatement { get; }
        private IEnumerable<long> RelatedBatchItemIds { get; }

        public static LinkBatchItemFinancialStatementBuilder TryCreate(IDataLoader loader, ItemUniqueId statementId)
        {
            if (statementId.Id == 0)
            {
                return null;
            }

            var fs = loader.LoadStatement(statementId);
            // ToList materializes the ids once. The Any check and the later enumeration in Build
            // then reuse the same list instead of querying the loader again.
            var matchedBatchItemIds =
                loader.LoadStatementBatchItemIdsByMessageId(fs.MessageId, fs.BankAccountId).ToList();

            if (!matchedBatchItemIds.Any())
            {
                return null;
            }
         
            return new LinkBatchItemFinancialStatementBuilder(matchedBatchItemIds, fs);
        }

        private LinkBatchItemFinancialStatementBuilder(IEnumerable<long> itemIds, FinancialStatement statement)
        {
            FinancialStatement = statement;
            RelatedBatchItemIds = itemIds;
        }

        public IEnumerable<ICommand> Build()
        {
            foreach (var batchItemId in RelatedBatchItemIds)
            {
                // Yields one command per batch item id. Each command carries the statement's Id,
                // Status and MessageId as loaded in TryCreate.
                yield return new LinkFinancialStatementBatchItemCommand
                {
                    FinancialStatementItemId = batchItemId,
                    RelatedFinancialStatementId = FinancialStatement.Id,
                    RelatedFinancialStatementStatus = FinancialStatement.Status,
                    FinancialStatementMessageId = FinancialStatement.MessageId
                };
            }
        }
    }
}
