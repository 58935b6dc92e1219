/*
 * Chooses the processing builder that confirms one payment order item, based on the runtime type
 * of the document the item refers to, and returns that builder's command collections. The document
 * is loaded once in the constructor. An unhandled document type therefore fails only when Build
 * calls CreateBuilder, with InvalidOperationException.
 */
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Builders
{
    public class PaymentOrderItemConfirmBuilder
    {
        protected IDataLoader Loader { get; }
        private PaymentOrderItem PaymentOrderItem { get; }
        private DocumentData PaymentOrderItemDocument { get; }

        public PaymentOrderItemConfirmBuilder(IDataLoader loader, PaymentOrderItem paymentOrderItem)
        {
            Loader = loader;
            PaymentOrderItem = paymentOrderItem;
            PaymentOrderItemDocument = loader.LoadDocumentData(paymentOrderItem.DocumentId);
        }

        public IEnumerable<CommandCollection> Build()
        {
            return CreateBuilder().Build();
        }

        private IProcessingBuilder CreateBuilder()
        {
            switch (PaymentOrderItemDocument)
            {
                case CreditorInvoice invoice:
                    var paymentBuilder = CreditorInvoiceExistingPaymentBuilder.TryCreate(Loader, PaymentOrderItem, invoice);
                    // A creditor invoice reuses an existing payment when TryCreate finds one.
                    // Otherwise it falls back to a builder that creates a new payment.
                    return paymentBuilder ?? (IProcessingBuilder) new CreditorInvoiceCreatePaymentBuilder(Loader, PaymentOrderItem, invoice);
                case CreditorPaymentDraft paymentDraft:
                    return new CreditorPaymentDraftBuilder(Loader, PaymentOrderItem, paymentDraft);
                case DebtorRefund debtorRefund:
                    var debtorCreditNote = (DebtorCreditNote) Loader
                        .FindRelatedDebtorOpenDocuments(PaymentOrderItemDocument)
                        .FirstOrDefault(x => x.GetType() == typeof(DebtorCreditNote));
                    // Without such a credit note, the refund is confirmed on its own through
                    // ExistingDebtorRefundBuilder.
                    if (debtorCreditNote != null)
                    {
                        return new DebtorCreditNoteExistingRefundBuilder(Loader, PaymentOrderItem, debtorCreditNote,
                            debtorRefund);
                    }

                    return new ExistingDebtorRefundBuilder(Loader, PaymentOrderItem, debtorRefund);
                default:
                    throw new System.InvalidOperationException("Unsupported document type");
            }
        }
    }
}
