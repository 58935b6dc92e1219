/*
 * Command closing a creditor payment order, identified by its id.
 */
namespace Nortavex.Business.Finance.Processing.Commands
{
    public class SetCreditorPaymentOrderStatusClosedCommand : ICommand
    {
        public long PaymentOrderId { get; }

        public SetCreditorPaymentOrderStatusClosedCommand(long itemId)
        {
            // The parameter named itemId is stored as the payment order id.
            PaymentOrderId = itemId;
        }
    }
}
