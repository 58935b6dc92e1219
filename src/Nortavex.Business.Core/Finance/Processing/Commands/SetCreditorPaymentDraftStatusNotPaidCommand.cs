/*
 * Command marking a creditor payment draft as not paid for a payment order.
 */
namespace Nortavex.Business.Finance.Processing.Commands
{
    public class SetCreditorPaymentDraftStatusNotPaidCommand : ICommand
    {
        public long PaymentOrderId { get; }
        public long DocumentId { get; }

        public SetCreditorPaymentDraftStatusNotPaidCommand(long documentId, long paymentOrderId)
        {
            DocumentId = documentId;
            PaymentOrderId = paymentOrderId;
        }
    }
}
