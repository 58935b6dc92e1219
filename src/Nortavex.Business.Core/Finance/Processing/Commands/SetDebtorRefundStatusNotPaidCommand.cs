/*
 * Command marking a debtor refund as not paid for a given payment order.
 */
namespace Nortavex.Business.Finance.Processing.Commands
{
    public class SetDebtorRefundStatusNotPaidCommand : ICommand
    {
        public long PaymentOrderId { get; }
        public long DocumentId { get; }

        public SetDebtorRefundStatusNotPaidCommand(long documentId, long paymentOrderId)
        {
            DocumentId = documentId;
            PaymentOrderId = paymentOrderId;
        }
    }
}
