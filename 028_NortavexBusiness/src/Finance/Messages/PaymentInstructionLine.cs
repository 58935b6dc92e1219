namespace Nortavex.Business.Finance.Messages
{
    /// <summary>
    /// One payment of a payment instruction document.
    /// </summary>
    public class PaymentInstructionLine
    {
        /// <summary>
        /// The company's bank account the payment is made from (terpBankAccounts).
        /// </summary>
        public long DebtorBankAccountId { get; set; }
    }
}
