/*
 * Command marking a single financial statement item as linked.
 */
namespace Nortavex.Business.Finance.Processing.Commands
{
    public class SetFinancialStatementItemLinkedCommand : ICommand
    {
        public long FinancialStatementItemId { get; }

        public SetFinancialStatementItemLinkedCommand(long itemId)
        {
            this.FinancialStatementItemId = itemId;
        }
    }
}
