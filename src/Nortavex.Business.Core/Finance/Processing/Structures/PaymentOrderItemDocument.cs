/*
 * Wraps another payment order item document and reduces its amount due by a related document
 * balance; for example, 500 due with a balance of 120 gives 380. Other members pass straight
 * through, and setting PaymentOrderId writes into the wrapped document.
 */
namespace Nortavex.Business.Finance.Processing.Structures
{
    public class PaymentOrderItemDocument : IPaymentOrderItemDocument
    {
        private IPaymentOrderItemDocument Document { get; }
        public decimal RelatedDocumentBalance { get; }

        public PaymentOrderItemDocument(IPaymentOrderItemDocument document, decimal relatedDocumentBalance)
        {
            Document = document;
            RelatedDocumentBalance = relatedDocumentBalance;
        }

        public long DocumentId => Document.DocumentId;
        public long CurrencyId => Document.CurrencyId;
        public decimal AmountDue => Document.AmountDue - RelatedDocumentBalance;

        public long PaymentOrderId
        {
            get { return Document.PaymentOrderId; }
            set { Document.PaymentOrderId = value; }
        }
    }
}
