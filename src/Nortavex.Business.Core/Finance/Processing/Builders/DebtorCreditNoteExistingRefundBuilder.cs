/*
 * Links a debit bank transaction to an existing debtor refund issued for a debtor credit note. It
 * then clears the credit note, the refund and their related open debtor documents. Both
 * constructors check bank account, currency and cleared state before storing anything. One
 * constructor takes a bank transaction and looks up a related payment order item; the other takes
 * the payment order item itself. TryCreate is the lookup entry point and accepts only a single
 * refund whose amount equals the transaction amount. Build yields the link and payment order
 * commands, then an exchange-rate update when no payment order item is involved, then clearing.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using Nortavex.Business.Finance.CashManagement;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;
using Nortavex.Business.Finance.Processing.Utils;

namespace Nortavex.Business.Finance.Processing.Builders
{
    public class DebtorCreditNoteExistingRefundBuilder
        : BuilderBase, IClearingBuilder
    {
        DebtorCreditNote CreditNote { get; }

        DebtorRefund Refund { get; }

        PaymentOrderItem PaymentOrderItem { get; }

        public ClearingDocumentCollection DocumentsForClearing { get; }

        public DebtorCreditNoteExistingRefundBuilder(IDataLoader loader, IBankTransaction bankTransaction,
            DebtorCreditNote creditNote, DebtorRefund refund) : base(loader, bankTransaction)
        {
            Contract.Requires(loader != null);
            Contract.Requires(bankTransaction != null);
            Contract.Requires(refund != null);
            AssertTransactionType(BankTransactionType.Debit);

            if (refund == null)
                throw new ArgumentNullException(nameof(refund));

            // Throws when the refund's bank account differs from the transaction's.
            refund.AssertTransactionBankAccountEqualsDocumentBankAccount(bankTransaction.BankAccount.Id);

            if (refund.CurrencyId != bankTransaction.TransactionCurrencyId)
                throw new ArgumentException("Refund currency differs from the bank transaction currency");

            // Both documents may be cleared or both open; a mixed pair is rejected.
            if (creditNote.IsCleared != refund.IsCleared)
                throw new InvalidOperationException("Documents have different IsCleared state");

            Refund = refund;
            CreditNote = creditNote;

            // Null when no payment order item relates to the credit note on the processing date;
            // this later selects the exchange-rate path in Build.
            PaymentOrderItem = loader.FindRelatedDebtorPaymentOrderItemData(CreditNote.DocumentId,
                CreditNote.DocumentNumber, BankTransactionDateHelper.GetDateForProcessing(BankTransaction));

            DocumentsForClearing = LoadDocumentsForClearing(loader, CreditNote, Refund);
        }

        public DebtorCreditNoteExistingRefundBuilder(IDataLoader loader, PaymentOrderItem paymentOrderItem,
            DebtorCreditNote creditNote, DebtorRefund refund) : base(loader, new BankTransaction(paymentOrderItem))
        {
            Contract.Requires(loader != null);
            Contract.Requires(paymentOrderItem != null);
            Contract.Requires(refund != null);

            if (refund == null)
                throw new ArgumentNullException(nameof(refund));

            // Bank account and currency come from the payment order item here, not from the
            // BankTransaction built from it.
            refund.AssertTransactionBankAccountEqualsDocumentBankAccount(paymentOrderItem.BankAccountId);

            if (refund.CurrencyId != paymentOrderItem.CurrencyId)
                throw new ArgumentException("Refund currency differs from the bank transaction currency");

            // This path requires both documents to be open, whereas the bank transaction overload
            // also accepts two cleared documents.
            if (creditNote.IsCleared || refund.IsCleared)
                throw new InvalidOperationException("Documents included in a payment order cannot be cleared");

            Refund = refund;
            CreditNote = creditNote;
            PaymentOrderItem = paymentOrderItem;

            DocumentsForClearing = LoadDocumentsForClearing(loader, CreditNote, Refund);
        }

        /// <summary>
        /// Credit note and refund are the primary documents, and both are filtered out of the
        /// related list so neither is counted twice. Example: if the lookup returns the credit
        /// note, the refund and one invoice, only the invoice is added as related.
        /// </summary>
        static ClearingDocumentCollection LoadDocumentsForClearing(IDataLoader loader, DebtorCreditNote creditNote,
            DebtorRefund refund)
        {
            return new ClearingDocumentCollection(new DocumentData[] { creditNote, refund },
                loader.FindRelatedDebtorOpenDocuments(creditNote)
                    .Where(x => x.DocumentId != creditNote.DocumentId && x.DocumentId != refund.DocumentId));
        }

        public static DebtorCreditNoteExistingRefundBuilder TryCreate(IDataLoader loader, IBankTransaction bankTransaction,
            DebtorCreditNote creditNote)
        {
            // Candidates come from the credit note and its amount. They are narrowed to the
            // transaction amount and the credit note's currency. The constructor separately
            // requires the refund currency to equal the transaction currency.
            var refunds = loader.FindRelatedDebtorRefunds(creditNote, creditNote.Amount)
                .Where(x => x.Amount == bankTransaction.Amount && x.CurrencyId == creditNote.CurrencyId).ToList();

            // Zero matches or more than one match both give null, so an ambiguous refund is never
            // picked. Example: two refunds of 100.00 against a 100.00 transaction return null.
            if (!refunds.Any())
                return null;
            if (refunds.Count > 1)
                return null;
            var refund = refunds.First();
            return new DebtorCreditNoteExistingRefundBuilder(loader, bankTransaction, creditNote, refund);
        }

        public override IEnumerable<CommandCollection> Build()
        {
            var cmds = new CommandCollection();
            // The statement item is linked to the existing refund; no new document is created.
            cmds.AddCommands(CreateLinkFinancialStatementItemToDebtorDocumentCommands(BankTransaction.FinancialStatementItemId, Refund));

            if (PaymentOrderItem != null)
            {
                var paymentOrderItemBuilder = new CompletePaymentOrderItemBuilder(Loader, PaymentOrderItem, Refund, BankTransaction);
                cmds.AddCommands(paymentOrderItemBuilder.BuildDebtorRefund());
            }
            yield return cmds;

            // The credit note's exchange rate is updated only when no payment order item is
            // involved.
            if (PaymentOrderItem == null)
            {
                var exchangeRateBuilder = new UpdateDebtorDocumentExchangeRateBuilder(Loader, BankTransaction, CreditNote);
                var changeExchangeRateCommands = exchangeRateBuilder.Build();

                if (changeExchangeRateCommands != null)
                    yield return changeExchangeRateCommands;
            }

            // Clearing is attempted whether or not an exchange-rate collection was yielded; a null
            // result adds nothing.
            var clearingCommands = new ClearDebtorDocumentBuilder(BankTransaction, DocumentsForClearing).Build();

            if (clearingCommands != null)
                yield return clearingCommands;
        }
    }
}
