namespace Nortavex.Business.Finance.PaymentOrders
{
    /// <summary>
    /// Confirms the items of creditor (purchase) payment orders.
    /// </summary>
    public interface ICreditorPaymentOrderConfirmation : IPaymentOrderConfirmation
    {
    }
}
