/*
 * Gathers the per-item results for one statement, identified by its unique id, in the order Add
 * receives them, and exposes them as a sequence.
 */
using System.Collections.Generic;
using System.Linq;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Finance.Processing
{
    public class FinancialStatementProcessingResult
    {
        public ItemUniqueId StatementUniqueId { get; }

        private List<FinancialStatementItemProcessingResult> itemResults = new List<FinancialStatementItemProcessingResult>();

        public FinancialStatementProcessingResult(ItemUniqueId statementUniqueId)
        {
            StatementUniqueId = statementUniqueId;
            itemResults = new List<FinancialStatementItemProcessingResult>();
        }

        public void Add(FinancialStatementItemProcessingResult itemResult)
        {
            itemResults.Add(itemResult);
        }

        public IEnumerable<FinancialStatementItemProcessingResult> ItemResults => itemResults;

        /// <summary>
        /// Bubbles up item errors: true when any item holds a failed command result, false for a
        /// statement with no items.
        /// </summary>
        public bool HasError => itemResults.Any(itemResult => itemResult.HasError);
    }
}
