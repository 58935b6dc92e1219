/*
 * Builds the commands that mark one payment order item as rejected. The item's document is set
 * back to not paid, the item is set failed with the given message, and a command closing the
 * payment order is appended when one is produced. The constructor loads the document and throws
 * ArgumentException when its id or currency differs from the item's. Build is an iterator yielding
 * a single collection, so none of its body, including the unsupported-type exception, runs until
 * the result is enumerated.
 */
using System.Collections.Generic;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Builders
{
    public class PaymentOrderItemRejectBuilder
    {
        private IDataLoader Loader { get; }
        private PaymentOrderItem PaymentOrderItem { get; }
        private IPaymentOrderItemDocument PaymentOrderItemDocument { get; }
        private string Message { get; }

        public PaymentOrderItemRejectBuilder(IDataLoader loader, PaymentOrderItem paymentOrderItem, string message)
        {
            Loader = loader;
            PaymentOrderItem = paymentOrderItem;
            // The loaded document is read through IPaymentOrderItemDocument. The checks below and
            // Build can then use DocumentId and CurrencyId whatever the concrete document type.
            PaymentOrderItemDocument = loader.LoadDocumentData(paymentOrderItem.DocumentId) as IPaymentOrderItemDocument;
            Message = message;

            if (PaymentOrderItem.DocumentId != PaymentOrderItemDocument.DocumentId)
            {
                throw new System.ArgumentException(string.Format(
                    "Payment order item refers to a wrong document id. Expected {0} actual {1}.",
                    PaymentOrderItem.DocumentId, PaymentOrderItemDocument.DocumentId));
            }

            if (PaymentOrderItemDocument.CurrencyId != PaymentOrderItem.CurrencyId)
            {
                throw new System.ArgumentException(string.Format(
                    "Wrong currency for a payment order item document. Expected {0} actual {1}.",
                    PaymentOrderItem.CurrencyId, PaymentOrderItemDocument.CurrencyId));
            }
        }

        public IEnumerable<CommandCollection> Build()
        {
            var commandCollection = new CommandCollection();

            // No bank transaction is passed to this builder. The close command therefore comes
            // from CompletePaymentOrderItemBuilder working over a BankTransaction built from the
            // payment order item itself.
            var completeBuilder = new CompletePaymentOrderItemBuilder(Loader, PaymentOrderItem,
                PaymentOrderItemDocument, new BankTransaction(PaymentOrderItem));
            ICommand closePaymentOrderCommand = null;

            // Creditor invoices and payment drafts use the creditor status, item and close
            // commands, and debtor refunds use the debtor ones. In every case the not-paid status
            // command is added before the failed-item command.
            switch (PaymentOrderItemDocument)
            {
                case CreditorInvoice _:
                    commandCollection.AddCommand(new SetCreditorInvoiceStatusNotPaidCommand(
                        PaymentOrderItemDocument.DocumentId, PaymentOrderItem.PaymentOrderId));
                    commandCollection.AddCommand(new SetCreditorPaymentOrderItemFailedCommand(
                        PaymentOrderItem.Id, PaymentOrderItem.PaymentOrderId, Message));
                    closePaymentOrderCommand = completeBuilder.CreateCloseCreditorPaymentOrderCommand();
                    break;
                case CreditorPaymentDraft _:
                    commandCollection.AddCommand(new SetCreditorPaymentDraftStatusNotPaidCommand(
                        PaymentOrderItemDocument.DocumentId, PaymentOrderItem.PaymentOrderId));
                    commandCollection.AddCommand(new SetCreditorPaymentOrderItemFailedCommand(
                        PaymentOrderItem.Id, PaymentOrderItem.PaymentOrderId, Message));
                    closePaymentOrderCommand = completeBuilder.CreateCloseCreditorPaymentOrderCommand();
                    break;
                case DebtorRefund _:
                    commandCollection.AddCommand(new SetDebtorRefundStatusNotPaidCommand(
                        PaymentOrderItemDocument.DocumentId, PaymentOrderItem.PaymentOrderId));
                    commandCollection.AddCommand(new SetDebtorPaymentOrderItemFailedCommand(
                        PaymentOrderItem.Id, PaymentOrderItem.PaymentOrderId, Message));
                    closePaymentOrderCommand = completeBuilder.CreateCloseDebtorPaymentOrderCommand();
                    break;
                default:
                    throw new System.ArgumentException("Unsupported document type");
            }

            // The close command is added only when the creator returned one. A null result leaves
            // just the two status commands.
            if (closePaymentOrderCommand != null)
            {
                commandCollection.AddCommand(closePaymentOrderCommand);
            }

            yield return commandCollection;
        }
    }
}
