namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation
{
    public interface IPaymentGenerator
    {
        /// <summary>
        /// The payment file (XML text) for one validated payment message.
        /// </summary>
        string GenerateXmlData(PaymentInfo payment);
    }
}
