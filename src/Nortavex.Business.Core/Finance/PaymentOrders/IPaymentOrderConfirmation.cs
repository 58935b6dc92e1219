/*
 * Reports the outcome for one payment order item: success, or failure with a message.
 */
namespace Nortavex.Business.Finance.PaymentOrders
{
    // ReSharper disable once InconsistentNaming
    public interface IPaymentOrderConfirmation
    {
        void ConfirmSuccess(long paymentOrderItemId);
        void ConfirmFailed(long paymentOrderItemId, string message);
    }
}
