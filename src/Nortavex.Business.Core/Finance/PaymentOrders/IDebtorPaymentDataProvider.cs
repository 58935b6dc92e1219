namespace Nortavex.Business.Finance.PaymentOrders
{
    /// <summary>
    /// The payment data of debtor (sales) documents, for payment orders of that side.
    /// </summary>
    public interface IDebtorPaymentDataProvider : IPaymentDataProvider
    {
    }
}
