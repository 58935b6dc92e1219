/*
 * Processes a statement by unique id, with separate calls for status update, batch item linking
 * and batch status, and raises progress events.
 */
using System;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Finance.Processing
{
    public interface IFinancialStatementProcessor
    {
        FinancialStatementProcessingResult ProcessMessage(ItemUniqueId statementUniqueId);
        void UpdateFinancialStatementStatus(ItemUniqueId statementUniqueId);
        void LinkBatchItems(ItemUniqueId statementUniqueId);
        void UpdateBatchItemStatus(ItemUniqueId statementUniqueId);
        event EventHandler<ProgressEventArgs> OnProgressChanged;
    }
}
