/*
 * Links a credit bank transaction to an existing debtor payment of a debtor invoice, updates the
 * payment's exchange rate, and clears the invoice, the payment and related open debtor documents.
 * TryCreate searches payments related to the invoice for the transaction amount. It builds only
 * when exactly one payment matches in both amount and currency. The constructor repeats those
 * checks as exceptions and adds bank account, customer account and cleared-state checks, so a
 * direct call with mismatched data fails. Build yields up to three collections: the link, an
 * optional exchange-rate update, and optional clearing.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using Nortavex.Business.Finance.CashManagement;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Builders
{
    public class DebtorInvoiceExistingPaymentBuilder
        : BuilderBase, IClearingBuilder
    {
        public DebtorInvoice Invoice { get; }

        public DebtorPayment Payment { get; }

        public ClearingDocumentCollection DocumentsForClearing { get; }

        public DebtorInvoiceExistingPaymentBuilder(IDataLoader loader, IBankTransaction bankTransaction,
            DebtorInvoice invoice, DebtorPayment payment) : base(loader, bankTransaction)
        {
            Contract.Requires(loader != null);
            Contract.Requires(bankTransaction != null);
            Contract.Requires(invoice != null);
            Contract.Requires(payment != null);
            // Rejects debit transactions; only incoming money is matched to debtor payments.
            AssertTransactionType(BankTransactionType.Credit);

            if (invoice.BankAccountId != bankTransaction.BankAccount.Id)
                throw new ArgumentException("Document bank account does not match bank transaction bank account");
            if (payment.CurrencyId != bankTransaction.TransactionCurrencyId)
                throw new ArgumentException("Payment currency differs from the bank transaction currency");
            if (payment.AccountId != invoice.AccountId)
                throw new ArgumentException("Payment account differs from the invoice account");
            // Amounts are printed with two decimals in the message, e.g. 100.5 shows as 100.50.
            if (payment.Amount != bankTransaction.Amount)
                throw new ArgumentException(
                    $"Payment amount [{payment.Amount:f2}] differs from the bank transaction amount [{bankTransaction.Amount:f2}]");
            // Invoice and payment must both be cleared or both open.
            if (invoice.IsCleared != payment.IsCleared)
            {
                throw new InvalidOperationException("Documents have different IsCleared state");
            }

            Invoice = invoice;
            Payment = payment;

            // Invoice and payment are the primary documents, and both are filtered out of the
            // related open documents so neither appears twice.
            DocumentsForClearing = new ClearingDocumentCollection(new DocumentData[] { Invoice, Payment },
                Loader.FindRelatedDebtorOpenDocuments(Invoice)
                    .Where(x => x.DocumentId != Payment.DocumentId && x.DocumentId != Invoice.DocumentId));
        }

        public static DebtorInvoiceExistingPaymentBuilder TryCreate(IDataLoader loader, IBankTransaction bankTransaction, DebtorInvoice invoice)
        {
            var relatedPayments = loader.FindRelatedDebtorPayments(invoice, bankTransaction.Amount)
                .ToList();

            // Filters again by exact amount and by the transaction currency, even though the
            // search was already given the amount.
            var payments = relatedPayments
                .Where(x => x.Amount == bankTransaction.Amount && x.CurrencyId == bankTransaction.TransactionCurrencyId).ToArray();
            // No match or several matches both return null, so the caller never gets an ambiguous
            // payment.
            if (!payments.Any())
                return null;
            if (payments.Count() > 1)
                return null;
            var payment = payments.Single();
            return new DebtorInvoiceExistingPaymentBuilder(loader, bankTransaction, invoice, payment);
        }

        public override IEnumerable<CommandCollection> Build()
        {
            var commands = new CommandCollection();
            // No payment is created; the statement item is related to the existing payment and
            // flagged as linked.
            var relationCommand = new CreateTransactionRelationToDebtorDocumentCommand(BankTransaction.FinancialStatementItemId, Payment);
            commands.AddCommand(relationCommand);
            commands.AddCommand(new SetFinancialStatementItemLinkedCommand(BankTransaction.FinancialStatementItemId));

            yield return commands;

            // The exchange-rate update is always attempted here, on the payment, and is yielded
            // only when non-null.
            var exchangeRateBuilder = new UpdateDebtorDocumentExchangeRateBuilder(Loader, BankTransaction, Payment);
            var changeExchangeRateCommands = exchangeRateBuilder.Build();

            if (changeExchangeRateCommands != null)
                yield return changeExchangeRateCommands;

            // Clears the invoice, the payment and the related open documents gathered at
            // construction; a null result yields nothing.
            var clearingCommands = new ClearDebtorDocumentBuilder(BankTransaction, DocumentsForClearing)
                .Build();

            if (clearingCommands != null)
                yield return clearingCommands;
        }
    }
}
