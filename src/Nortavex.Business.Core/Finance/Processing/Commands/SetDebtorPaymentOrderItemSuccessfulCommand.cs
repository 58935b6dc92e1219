/*
 * Marks a debtor payment order item as SuccessfulAndConfirmed, with a null message.
 */
using Nortavex.Business.Finance.PaymentOrders;

namespace Nortavex.Business.Finance.Processing.Commands
{
    public class SetDebtorPaymentOrderItemSuccessfulCommand : SetPaymentOrderItemStatusCommand
    {
        public SetDebtorPaymentOrderItemSuccessfulCommand(long itemId, long paymentOrderId)
            : base(itemId, paymentOrderId, PaymentOrderItemStatus.SuccessfulAndConfirmed, null)
        {
        }
    }
}
