namespace Nortavex.Business.Finance.Messages
{
    /// <summary>
    /// The data of one payment order message, as the payment data provider gathers it.
    /// </summary>
    public class PaymentInstructionDocument
    {
        public string MessageUniqueId { get; set; }
    }
}
