/*
 * Mutable command linking a financial statement item to a related statement, its status and
 * message id.
 */
namespace Nortavex.Business.Finance.Processing.Commands
{
    public class LinkFinancialStatementBatchItemCommand : ICommand
    {
        public long FinancialStatementItemId { get; set; }

        public long RelatedFinancialStatementId { get; set; }

        public FinancialStatementStatus RelatedFinancialStatementStatus { get; set; }

        public string FinancialStatementMessageId { get; set; }
    }
}
