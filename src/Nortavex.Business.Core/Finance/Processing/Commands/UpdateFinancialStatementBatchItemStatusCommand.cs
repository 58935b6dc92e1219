/*
 * Mutable command updating a statement batch item's status relative to a related statement.
 */
namespace Nortavex.Business.Finance.Processing.Commands
{
    public class UpdateFinancialStatementBatchItemStatusCommand : ICommand
    {
        public long FinancialStatementBatchItemId { get; set; }

        public long RelatedFinancialStatementId { get; set; }
    }
}
