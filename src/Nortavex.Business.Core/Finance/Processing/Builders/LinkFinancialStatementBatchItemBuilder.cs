/*
 * Links a financial statement batch item to another statement, found by the item's message id
 * within a bank account. TryCreate returns null when the item has no message id or the loader
 * finds no statement. Otherwise it captures that statement's id and status. Build returns one
 * command that carries these values along with the item's id and message id.
 */
namespace Nortavex.Business.Finance.Processing.Builders
{
    using Commands;
    using Structures;

    public class LinkFinancialStatementBatchItemBuilder
    {
        private FinancialStatementBatchItem FinancialStatementItem { get; }

        private long RelatedFinancialStatementId { get; }

        private FinancialStatementStatus RelatedFinancialStatementStatus { get; }

        public static LinkFinancialStatementBatchItemBuilder TryCreate(IDataLoader loader, FinancialStatementBatchItem item, long bankAccountId)
        {
            // Both a null and an empty message id give null, without a call to the loader.
            if (string.IsNullOrEmpty(item.MessageId))
            {
                return null;
            }

            var relatedFinancialStatement = loader.LoadStatementByMessageId(item.MessageId, bankAccountId);

            if (relatedFinancialStatement == null)
            {
                return null;
            }

            return new LinkFinancialStatementBatchItemBuilder(item, relatedFinancialStatement.Id, relatedFinancialStatement.Status);
        }

        /// <summary>
        /// The constructor is private, so every instance comes through TryCreate and refers to a
        /// statement that was found.
        /// </summary>
        private LinkFinancialStatementBatchItemBuilder(FinancialStatementBatchItem item, long relatedFinancialStatementId, FinancialStatementStatus relatedFinancialStatementStatus)
        {
            this.FinancialStatementItem = item;
            this.RelatedFinancialStatementId = relatedFinancialStatementId;
            this.RelatedFinancialStatementStatus = relatedFinancialStatementStatus;
        }

        /// <summary>
        /// Each call returns a new command built from the values captured at creation.
        /// </summary>
        public ICommand Build()
        {
            return new LinkFinancialStatementBatchItemCommand
            {
                FinancialStatementItemId = this.FinancialStatementItem.UniqueId.Id,
                RelatedFinancialStatementId = this.RelatedFinancialStatementId,
                RelatedFinancialStatementStatus = this.RelatedFinancialStatementStatus,
                FinancialStatementMessageId = this.FinancialStatementItem.MessageId
            };
        }
    }
}
