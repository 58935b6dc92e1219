/*
 * Applies a bank payment status report to a payment order. Each row is classified: rejected rows
 * become item rejection commands, and most other outcomes are recorded as localizable messages
 * instead of exceptions. Build passes every row to ProcessRow, which adds the id of each rejected
 * item to a shared list, and that list decides whether the order is closed. Messages exposes the
 * collected diagnostics; the list is never cleared, so every Build call appends to it.
 */
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.Finance.Messages;
using Nortavex.Business.Finance.PaymentOrders;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;
using Nortavex.Business.Finance.Processing.Utils;
using Nortavex.Common.Payments.CustomerCreditTransferInitiation.Helpers;

namespace Nortavex.Business.Finance.Processing.Builders
{
    public class RejectPaymentOrderItemsByReportBuilder : IProcessingBuilder
    {
        private readonly List<LocalizableMessage> messages;

        private IDataLoader DataLoader { get; }
        private PaymentOrder PaymentOrder { get; }
        private IEnumerable<PaymentStatusReportDataRow> Rows { get; }

        public IEnumerable<LocalizableMessage> Messages => messages;

        public RejectPaymentOrderItemsByReportBuilder(IDataLoader dataLoader, PaymentOrder paymentOrder,
            IEnumerable<PaymentStatusReportDataRow> rows)
        {
            DataLoader = dataLoader;
            Rows = rows;
            PaymentOrder = paymentOrder;
            messages = new List<LocalizableMessage>();
        }

        public IEnumerable<CommandCollection> Build()
        {
            var commandCollections = new List<CommandCollection>();
            var rejectedOrderItems = new List<long>();

            foreach (var rowData in Rows)
            {
                commandCollections.AddRange(ProcessRow(rejectedOrderItems, rowData));
            }

            // With no rejected rows, for example a report of only accepted rows, no close command
            // is added.
            if (!rejectedOrderItems.Any())
            {
                return commandCollections;
            }

            if (DataLoader.GetUnconfirmedPaymentOrderLineIds(PaymentOrder.Id.Id).Except(rejectedOrderItems).Any())
            {
                return commandCollections;
            }

            TrySetPaymentOrderStatusClosed(commandCollections);
            return commandCollections;
        }

        private void TrySetPaymentOrderStatusClosed(List<CommandCollection> commandCollections)
        {
            // Any type other than Credit closes through the debtor command.
            if (PaymentOrder.CreditDebitType == CreditDebitType.Credit)
            {
                commandCollections.AddCommandIfNotExists(
                    new SetCreditorPaymentOrderStatusClosedCommand(PaymentOrder.Id.Id));
            }
            else
            {
                commandCollections.AddCommandIfNotExists(
                    new SetDebtorPaymentOrderStatusClosedCommand(PaymentOrder.Id.Id));
            }
        }

        private IEnumerable<CommandCollection> ProcessRow(List<long> processedOrderItems, PaymentStatusReportDataRow rowData)
        {
            // Partial is invalid for a single row and aborts the whole Build with an exception,
            // unlike the statuses handled below.
            if (rowData.Status == PaymentStatusReportType.Partial)
            {
                throw new System.ArgumentException("Payment order status report row should not have Partial status");
            }
            if (rowData.Status == PaymentStatusReportType.Accepted)
            {
                return Enumerable.Empty<CommandCollection>();
            }

            // Conversion comes before the Warning check because the warning message needs the
            // converted document id. A row that fails conversion only records a message and is
            // skipped.
            if (!IdConversionHelper.SwiftStringToDocumentId(rowData.Id, out long documentId))
            {
                var message = new LocalizableMessage("PaymentOrderStatusSwiftConversionError",
                    "Failed to convert the Swift ID into a Prime ID for: {0}");
                message.SetString("0", rowData.Id);
                messages.Add(message);
                return Enumerable.Empty<CommandCollection>();
            }

            if (rowData.Status == PaymentStatusReportType.Warning)
            {
                var message = new LocalizableMessage("PaymentOrderStatusWarningPosition",
                    "Warning in payment order for document {0}: {1}");
                message.SetInt64("0", documentId);
                message.SetString("1", rowData.StatusReason);
                messages.Add(message);
                return Enumerable.Empty<CommandCollection>();
            }

            // The lookup is by payment order and document id. A null result means the document has
            // no item in this order.
            var paymentOrderItem = DataLoader.GetPaymentOrderItemDataForDocument(PaymentOrder.Id, documentId);

            if (paymentOrderItem == null)
            {
                var message = new LocalizableMessage("PaymentOrderStatusFailedToFoundPosition",
                    "No corresponding payment order position was found for document: {0}");
                message.SetInt64("0", documentId);
                messages.Add(message);
                return Enumerable.Empty<CommandCollection>();
            }

            // An item already confirmed as successful is not rejected. The conflict is recorded,
            // the row is skipped, and the remaining rows are still processed.
            if (paymentOrderItem.Status == PaymentOrderItemStatus.SuccessfulAndConfirmed)
            {
                var message = new LocalizableMessage("PaymentOrderStatusPaymentOrderItemStatusConflict",
                    "The payment order status report claims that the document {0} was rejected by the bank, however it has been manually confirmed already. Processing was aborted.");
                message.SetString("0", paymentOrderItem.DocumentNumber);
                messages.Add(message);
                return Enumerable.Empty<CommandCollection>();
            }
            else if (paymentOrderItem.Status == PaymentOrderItemStatus.FailedAndConfirmed)
            {
                // An item already confirmed as failed gets only an informational message and is
                // not rejected again.
                var message = new LocalizableMessage("PaymentOrderStatusPaymentOrderItemRejected",
                    "The payment order for document {0} was rejected by the bank.");
                message.SetString("0", paymentOrderItem.DocumentNumber);
                messages.Add(message);
                return Enumerable.Empty<CommandCollection>();
            }

            var builder = new PaymentOrderItemRejectBuilder(DataLoader, paymentOrderItem, rowData.StatusReason);
            // The builder constructor above has already run its id and currency checks before the
            // id is recorded. Its lazy commands are enumerated later by the AddRange in Build.
            processedOrderItems.Add(paymentOrderItem.Id);
            return builder.Build();
        }
    }
}
