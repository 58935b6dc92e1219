/*
 * Yields commands that refresh a financial statement's status and then propagate the change to the
 * batch items in other statements that reference it. Each batch item's status update is followed
 * by a status update of the statement that holds that item, so the effect moves one level outward.
 */
using System.Collections.Generic;
using System.Diagnostics;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.Finance.Processing.Builders {
    public class UpdateFinancialStatementStatusBuilder {
        private static readonly TraceSource Trace = new TraceSource("Business.Financials.Payments");
        private IDataLoader Loader { get; }
        private long FinancialStatementId { get; }

        public UpdateFinancialStatementStatusBuilder(IDataLoader loader, long financialStatementId) {
            Loader = loader;
            FinancialStatementId = financialStatementId;
        }

        public IEnumerable<CommandCollection> Build() {
            var commandCollection = new CommandCollection(new UpdateFinancialStatementStatusCommand {
                FinancialStatementId = FinancialStatementId,
            });
            yield return commandCollection;

            // The loader is queried only after the caller moves past the first collection. For
            // each referencing batch item, its status update comes before the status update of the
            // statement that contains it, and the link is traced.
            var batchItems = Loader.LoadReferencingFinancialStatementBatchItems(FinancialStatementId);
            foreach (var batchItem in batchItems) {
                yield return new CommandCollection(new UpdateFinancialStatementBatchItemStatusCommand {
                    FinancialStatementBatchItemId = batchItem.UniqueId.Id,
                    RelatedFinancialStatementId = batchItem.RelatedFinancialStatementUniqueId.Id,
                });
                yield return new CommandCollection(new UpdateFinancialStatementStatusCommand {
                    FinancialStatementId = batchItem.FinancialStatementUniqueId.Id,
                });
                Trace.Information($"Financial statement {FinancialStatementId} is linked to batch item {batchItem.UniqueId.Id}");
            }
        }
    }
}
