/*
 * Rejects a whole payment order. Every unconfirmed line goes through PaymentOrderItemRejectBuilder
 * with the same reason, and a command closing the order is added at the end. Before any commands
 * are built, Build throws a localizable exception if a confirmed line is already
 * SuccessfulAndConfirmed, so nothing is produced in that case. Build returns a list rather than
 * yielding, so the check and all loader calls run as soon as it is called.
 */
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.Finance.PaymentOrders;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;
using Nortavex.Business.Finance.Processing.Utils;

namespace Nortavex.Business.Finance.Processing.Builders
{
    public class PaymentOrderRejectBuilder : IProcessingBuilder
    {
        private IDataLoader DataLoader { get; }
        private PaymentOrder PaymentOrder { get; }
        private string Reason { get; }

        public PaymentOrderRejectBuilder(IDataLoader dataLoader, PaymentOrder paymentOrder, string reason)
        {
            DataLoader = dataLoader;
            Reason = reason;
            PaymentOrder = paymentOrder;
        }

        public IEnumerable<CommandCollection> Build()
        {
            AssertPaymentOrderItemStatuses();

            // Line ids come back as raw longs for PaymentOrder.Id.Id. Each is paired with the full
            // PaymentOrder.Id again to load its item data.
            var orderItemIds = DataLoader.GetUnconfirmedPaymentOrderLineIds(PaymentOrder.Id.Id);
            var commandCollections = new List<CommandCollection>();
            foreach (var orderItemId in orderItemIds)
            {
                var paymentOrderItem = DataLoader.GetPaymentOrderItemData(PaymentOrder.Id, orderItemId);
                var builder = new PaymentOrderItemRejectBuilder(DataLoader, paymentOrderItem, Reason);
                // AddRange enumerates each item builder's lazy result at once. The item's type
                // errors therefore surface inside this loop, and its id and currency checks
                // already ran in the constructor above.
                commandCollections.AddRange(builder.Build());
            }

            TrySetPaymentOrderStatusClosed(commandCollections);
            return commandCollections;
        }

        private void AssertPaymentOrderItemStatuses()
        {
            // Only confirmed lines are inspected here. A confirmed line in any status other than
            // SuccessfulAndConfirmed passes the check.
            var confirmedPaymentOrderLineIds = DataLoader.GetConfirmedPaymentOrderLineIds(PaymentOrder.Id.Id);

            if (!confirmedPaymentOrderLineIds.Any())
            {
                return;
            }

            foreach (var confirmedPaymentOrderLineId in confirmedPaymentOrderLineIds)
            {
                var confirmedPaymentOrderItemData = DataLoader.GetPaymentOrderItemData(PaymentOrder.Id, confirmedPaymentOrderLineId);
                if (confirmedPaymentOrderItemData.Status == PaymentOrderItemStatus.SuccessfulAndConfirmed)
                {
                    var ex = new LocalizableException("PaymentOrderStatusPaymentOrderItemStatusConflict",
                        "The payment order status report claims that the document {0} was rejected by the bank, however it has been manually confirmed already. Processing was aborted.");
                    ex.LocalizableMessage.SetString("0", confirmedPaymentOrderItemData.DocumentNumber);
                    throw ex;
                }
            }
        }

        private void TrySetPaymentOrderStatusClosed(List<CommandCollection> commandCollections)
        {
            // Any CreditDebitType other than Credit, not only Debit, falls to the debtor close
            // command.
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
    }
}
