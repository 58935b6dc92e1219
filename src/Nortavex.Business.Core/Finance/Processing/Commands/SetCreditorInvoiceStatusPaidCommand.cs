/*
 * Command marking a creditor invoice as paid for a payment order on a given date; all values are
 * read-only after construction.
 */
using System;

namespace Nortavex.Business.Finance.Processing.Commands
{
    public class SetCreditorInvoiceStatusPaidCommand : ICommand
    {
        public long PaymentOrderId { get; }
        public long DocumentId { get; }
        public DateTime PaymentDate { get; }

        public SetCreditorInvoiceStatusPaidCommand(long documentId, long paymentOrderId, DateTime paymentDate)
        {
            this.PaymentOrderId = paymentOrderId;
            this.DocumentId = documentId;
            this.PaymentDate = paymentDate;
        }
    }
}
