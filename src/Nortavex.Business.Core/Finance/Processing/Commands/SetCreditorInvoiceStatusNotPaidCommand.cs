/*
 * Command marking a creditor invoice as not paid for a given payment order.
 */
namespace Nortavex.Business.Finance.Processing.Commands
{
    public class SetCreditorInvoiceStatusNotPaidCommand : ICommand
    {
        public long PaymentOrderId { get; }
        public long DocumentId { get; }

        public SetCreditorInvoiceStatusNotPaidCommand(long documentId, long paymentOrderId)
        {
            this.PaymentOrderId = paymentOrderId;
            this.DocumentId = documentId;
        }
    }
}
