namespace Nortavex.Business.Finance.Messages
{
    /// <summary>
    /// A generated payment file: its XML text, the number of payments it holds and their total.
    /// </summary>
    public class PaymentGeneratorResult
    {
        public PaymentGeneratorResult(string xml, int numberOfPayments, decimal totalAmount)
        {
            Xml = xml;
            NumberOfPayments = numberOfPayments;
            TotalAmount = totalAmount;
        }

        public string Xml { get; }
        public int NumberOfPayments { get; }
        public decimal TotalAmount { get; }
    }
}
