namespace Nortavex.Business.Finance.PaymentOrders
{
    /// <summary>
    /// The payment data of creditor (purchase) documents, for payment orders of that side.
    /// </summary>
    public interface ICreditorPaymentDataProvider : IPaymentDataProvider
    {
    }
}
