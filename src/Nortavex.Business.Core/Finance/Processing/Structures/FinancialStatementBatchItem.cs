/*
 * Batch entry of a financial statement: its own id, owning and related statement ids, status, bank
 * account, message id and number of transactions.
 */
using Nortavex.ObjectModel;

namespace Nortavex.Business.Finance.Processing.Structures
{
    public class FinancialStatementBatchItem : IFinancialStatementItem
    {
        public ItemUniqueId UniqueId { get; set; }
        public ItemUniqueId FinancialStatementUniqueId { get; set; }
        public ItemUniqueId RelatedFinancialStatementUniqueId { get; set; }
        public FinancialStatementItemStatus Status { get; set; }
        public BankAccount BankAccount { get; set; }

        public string MessageId { get; set; }
        public int NumberOfTransactions { get; set; }
    }
}
