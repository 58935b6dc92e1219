/*
 * Command closing a debtor payment order, identified by its id.
 */
namespace Nortavex.Business.Finance.Processing.Commands
{
    public class SetDebtorPaymentOrderStatusClosedCommand : ICommand
    {
        public long PaymentOrderId { get; }

        public SetDebtorPaymentOrderStatusClosedCommand(long itemId)
        {
            PaymentOrderId = itemId;
        }
    }
}
