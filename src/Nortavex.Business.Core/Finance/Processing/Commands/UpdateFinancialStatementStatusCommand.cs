/*
 * Mutable command updating a financial statement's status.
 */
namespace Nortavex.Business.Finance.Processing.Commands
{
    public class UpdateFinancialStatementStatusCommand : ICommand
    {
        public long FinancialStatementId { get; set; }
    }
}
