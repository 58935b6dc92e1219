/*
 * Yields one status-update collection for each batch item row of a financial statement that refers
 * to another statement. Each command carries the batch item id and the related statement id.
 */
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Builders {
    public class UpdateFinancialStatementBatchItemStatusBuilder {
        private IDataLoader Loader { get; }
        private long FinancialStatementId { get; }

        public UpdateFinancialStatementBatchItemStatusBuilder(IDataLoader loader, long financialStatementId) {
            Loader = loader;
            FinancialStatementId = financialStatementId;
        }

        public IEnumerable<CommandCollection> Build() {
            // ToList reads the rows once, on first enumeration, before any collection is yielded.
            // Rows that are not batch items, or whose related statement id is 0, are dropped.
            var statementBatchItems = Loader
                .LoadStatementRows(FinancialStatementId)
                .Select(i => i as FinancialStatementBatchItem)
                .Where(i => {
                    return i != null && i.RelatedFinancialStatementUniqueId.Id != 0;
                })
                .ToList();
            foreach (var batchItem in statementBatchItems) {
                yield return new CommandCollection(new UpdateFinancialStatementBatchItemStatusCommand {
                    FinancialStatementBatchItemId = batchItem.UniqueId.Id,
                    RelatedFinancialStatementId = batchItem.RelatedFinancialStatementUniqueId.Id,
                });
            }
        }
    }
}
