/*
 * Marks a creditor payment order item as FailedAndConfirmed and stores the failure message.
 */
using Nortavex.Business.Finance.PaymentOrders;

namespace Nortavex.Business.Finance.Processing.Commands
{
    public class SetCreditorPaymentOrderItemFailedCommand : SetPaymentOrderItemStatusCommand
    {
        public SetCreditorPaymentOrderItemFailedCommand(long itemId, long paymentOrderId, string message)
            : base(itemId, paymentOrderId, PaymentOrderItemStatus.FailedAndConfirmed, message)
        {
        }
    }
}
