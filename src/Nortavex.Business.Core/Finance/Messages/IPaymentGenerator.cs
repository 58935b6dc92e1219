namespace Nortavex.Business.Finance.Messages
{
    /// <summary>
    /// Builds the payment file of a payment order from the data the payment data provider gathers.
    /// </summary>
    public interface IPaymentGenerator
    {
        /// <summary>
        /// True: the bank books the payments of the file as one collective amount; false: each
        /// payment on its own.
        /// </summary>
        void SetBatchBooking(bool batchBooking);

        PaymentGeneratorResult GenerateXml(PaymentInstructionDocument paymentInstruction);
    }
}
