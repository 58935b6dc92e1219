/*
 * Builds the commands that complete one payment order item once its bank transaction is known.
 * These settle the creditor invoice, creditor payment draft or debtor refund, mark the item
 * successful, and close the whole payment order when this item is its last unconfirmed line. The
 * constructor checks that item, document and transaction belong together. Each Build method is a
 * lazy iterator, so its checks and the loader query run only when the result is enumerated.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;
using Nortavex.Business.Finance.Processing.Utils;

namespace Nortavex.Business.Finance.Processing.Builders {
    public class CompletePaymentOrderItemBuilder {
        protected IDataLoader Loader { get; }
        private PaymentOrderItem PaymentOrderItem { get; }
        private IPaymentOrderItemDocument PaymentOrderItemDocument { get; }
        protected IBankTransaction BankTransaction { get; }

        /// <summary>
        /// Throws ArgumentException when the item points at another document id, or when the
        /// document currency differs from the transaction currency.
        /// </summary>
        public CompletePaymentOrderItemBuilder(IDataLoader loader, PaymentOrderItem paymentOrderItem, IPaymentOrderItemDocument document, IBankTransaction bankTransaction) {
            Loader = loader;
            PaymentOrderItem = paymentOrderItem;
            PaymentOrderItemDocument = document;
            BankTransaction = bankTransaction;
            
            if (PaymentOrderItem.DocumentId != PaymentOrderItemDocument.DocumentId) {
                throw new ArgumentException($"Payment order item refers to a wrong document id. Excepted {PaymentOrderItem.DocumentId} actual {PaymentOrderItemDocument.DocumentId}.");
            }
            if (PaymentOrderItemDocument.CurrencyId != BankTransaction.TransactionCurrencyId) {
                throw new ArgumentException($"Wrong bank transaction currency for a purchase order item document. Excepted {PaymentOrderItemDocument.CurrencyId} actual {BankTransaction.TransactionCurrencyId}.");
            }
        }

        /// <summary>
        /// An exact match between AmountDue and the transaction amount yields the paid command with
        /// the processing date. Any other amount, larger or smaller, yields the not-paid command.
        /// In both cases the item is then marked successful, and the close command follows only if
        /// IsLastPaymentOrderItem holds.
        /// </summary>
        public IEnumerable<ICommand> BuildCreditorInvoice() {
            if (PaymentOrderItem == null) {
                yield break;
            }
            if (PaymentOrderItemDocument.AmountDue == BankTransaction.Amount) {
                yield return new SetCreditorInvoiceStatusPaidCommand(PaymentOrderItemDocument.DocumentId, PaymentOrderItem.PaymentOrderId, BankTransactionDateHelper.GetDateForProcessing(BankTransaction));
            } else {
                yield return new SetCreditorInvoiceStatusNotPaidCommand(PaymentOrderItemDocument.DocumentId, PaymentOrderItem.PaymentOrderId);
            }
            yield return new SetCreditorPaymentOrderItemSuccessfulCommand(PaymentOrderItem.Id, PaymentOrderItem.PaymentOrderId);
            var closeOrderCommand = CreateCloseCreditorPaymentOrderCommand();
            if (closeOrderCommand != null) {
                yield return closeOrderCommand;
            }
        }
        
        /// <summary>
        /// Handles full payment only: a differing amount throws NotImplementedException on the
        /// first enumeration, not when the method is called. The paid command also takes the
        /// transaction's account currency and exchange rate.
        /// </summary>
        public IEnumerable<ICommand> BuildCreditorPaymentDraft() {
            if (PaymentOrderItemDocument.AmountDue != BankTransaction.Amount) {
                throw new NotImplementedException("Partial payment for a payment draft is not supported");
            }
            yield return new SetCreditorPaymentDraftStatusPaidCommand(PaymentOrderItemDocument.DocumentId, PaymentOrderItem.PaymentOrderId, BankTransaction.AccountCurrencyId, BankTransaction.ExchangeRate, BankTransactionDateHelper.GetDateForProcessing(BankTransaction));
            yield return new SetCreditorPaymentOrderItemSuccessfulCommand(PaymentOrderItem.Id, PaymentOrderItem.PaymentOrderId);
            var closeOrderCommand = CreateCloseCreditorPaymentOrderCommand();
            if (closeOrderCommand != null) {
                yield return closeOrderCommand;
            }
        }

        /// <summary>
        /// Follows the same order as BuildCreditorInvoice, except that the paid refund command
        /// takes the exchange rate instead of a date.
        /// </summary>
        public IEnumerable<ICommand> BuildDebtorRefund() {
            if (PaymentOrderItem == null) {
                yield break;
            }
            if (PaymentOrderItemDocument.AmountDue == BankTransaction.Amount) {
                yield return new SetDebtorRefundStatusPaidCommand(
                    PaymentOrderItemDocument.DocumentId,
                    PaymentOrderItem.PaymentOrderId,
                    BankTransaction.ExchangeRate);
            } else {
                yield return new SetDebtorRefundStatusNotPaidCommand(PaymentOrderItemDocument.DocumentId, PaymentOrderItem.PaymentOrderId);
            }
            yield return new SetDebtorPaymentOrderItemSuccessfulCommand(PaymentOrderItem.Id, PaymentOrderItem.PaymentOrderId);
            var closeOrderCommand = CreateCloseDebtorPaymentOrderCommand();
            if (closeOrderCommand != null) {
                yield return closeOrderCommand;
            }
        }

        public ICommand CreateCloseCreditorPaymentOrderCommand() {
            return IsLastPaymentOrderItem() ? new SetCreditorPaymentOrderStatusClosedCommand(PaymentOrderItem.PaymentOrderId) : null;
        }

        public ICommand CreateCloseDebtorPaymentOrderCommand() {
            return IsLastPaymentOrderItem() ? new SetDebtorPaymentOrderStatusClosedCommand(PaymentOrderItem.PaymentOrderId) : null;
        }

        /// <summary>
        /// Reads the order's unconfirmed line ids through the loader. No ids throws; two or more
        /// returns false, so the order stays open. A single id must be this item, otherwise it
        /// throws; if it is, the result is true. Example: open ids 7 and 9 for item 7 give false,
        /// id 7 alone gives true, and id 9 alone throws.
        /// </summary>
        private bool IsLastPaymentOrderItem() {
            var items = Loader.GetUnconfirmedPaymentOrderLineIds(PaymentOrderItem.PaymentOrderId);
            if (!items.Any()) {
                throw new InvalidOperationException("Payment order has no open items");
            }
            if (items.Count() > 1) {
                return false;
            }
            if (items.First() != PaymentOrderItem.Id) {
                throw new InvalidOperationException($"Payment order has one open item. Expected id [{PaymentOrderItem.Id}], actual [{items.First()}]");
            }
            return true;
        }
    }
}
