namespace Nortavex.Business.Finance.PaymentOrders
{
    /// <summary>
    /// Confirms the items of debtor (sales) payment orders.
    /// </summary>
    public interface IDebtorPaymentOrderConfirmation : IPaymentOrderConfirmation
    {
    }
}
