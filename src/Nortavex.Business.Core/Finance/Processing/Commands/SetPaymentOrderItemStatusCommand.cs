/*
 * Base for the payment order item status commands. Subclasses fix the status and decide whether a
 * message is passed, null on success.
 */
using Nortavex.Business.Finance.PaymentOrders;

namespace Nortavex.Business.Finance.Processing.Commands
{
    public abstract class SetPaymentOrderItemStatusCommand : ICommand
    {
        public long PaymentOrderId { get; }
        public long ItemId { get; }
        public PaymentOrderItemStatus Status { get; }
        public string Message { get; }

        /// <summary>
        /// Protected, so it can only be built through a subclass that supplies the status.
        /// </summary>
        protected SetPaymentOrderItemStatusCommand(long itemId, long paymentOrderId,
            PaymentOrderItemStatus status, string message)
        {
            this.PaymentOrderId = paymentOrderId;
            this.ItemId = itemId;
            this.Status = status;
            this.Message = message;
        }
    }
}
