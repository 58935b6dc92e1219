/*
 * Handles creditor payment drafts that are settled through a payment order. The draft must match
 * the debit transaction's currency, amount and bank account. It can be built from a bank
 * transaction, in which case the order item is looked up, or straight from an order item, which is
 * wrapped as a transaction. Build fails without an order item, and otherwise yields one batch that
 * links the draft and completes the order item.
 */
namespace Nortavex.Business.Finance.Processing.Builders
{
    using System;
    using System.Collections.Generic;
    using CashManagement;
    using Commands;
    using Structures;
    using Utils;

    public class CreditorPaymentDraftBuilder : BuilderBase
    {
        private CreditorPaymentDraft PaymentDraft { get; }

        private PaymentOrderItem PaymentOrderItem { get; }

        public CreditorPaymentDraftBuilder(IDataLoader loader, IBankTransaction bankTransaction, CreditorPaymentDraft paymentDraft)
            : base(loader, bankTransaction)
        {
            this.AssertTransactionType(BankTransactionType.Debit);
            this.PaymentDraft = paymentDraft;
            // The lookup may return null. That is not rejected here, but Build later throws for
            // it.
            this.PaymentOrderItem = loader.FindRelatedCreditorPaymentOrderItemData(this.PaymentDraft.DocumentId, this.PaymentDraft.DocumentNumber, BankTransactionDateHelper.GetDateForProcessing(bankTransaction));
            // This check reads PaymentDraft, so it must run after the draft is assigned.
            this.AssertBankTransaction();
        }

        public CreditorPaymentDraftBuilder(IDataLoader loader, PaymentOrderItem paymentOrderItem, CreditorPaymentDraft paymentDraft)
            : base(loader, new BankTransaction(paymentOrderItem))
        {
            this.AssertTransactionType(BankTransactionType.Debit);
            this.PaymentOrderItem = paymentOrderItem;
            this.PaymentDraft = paymentDraft;
            this.AssertBankTransaction();
        }

        /// <summary>
        /// Each property must be exactly equal, and the first mismatch throws
        /// InvalidOperationException.
        /// </summary>
        private void AssertBankTransaction()
        {
            if (this.PaymentDraft.CurrencyId != this.BankTransaction.TransactionCurrencyId)
            {
                throw new InvalidOperationException("Document currency does not match bank transaction currency");
            }

            if (this.PaymentDraft.Amount != this.BankTransaction.Amount)
            {
                throw new InvalidOperationException("Document amount does not match bank transaction amount");
            }

            if (this.PaymentDraft.BankAccountId != this.BankTransaction.BankAccount.Id)
            {
                throw new InvalidOperationException("Document bank account does not match bank transaction bank account");
            }
        }

        public override IEnumerable<CommandCollection> Build()
        {
            // Because Build is an iterator, this exception surfaces on the first enumeration, not
            // when Build is called.
            if (this.PaymentOrderItem == null)
            {
                throw new InvalidOperationException("Creditor payment drafts should exist only in the context of a payment order");
            }

            var commands = new CommandCollection();

            commands.AddCommands(this.CreateLinkFinancialStatementItemToCreditorDocumentCommands(this.BankTransaction.FinancialStatementItemId, this.PaymentDraft));
            // Completion commands for the draft are added to the same batch as the link commands.
            var paymentOrderItemBuilder = new CompletePaymentOrderItemBuilder(this.Loader, this.PaymentOrderItem, this.PaymentDraft, this.BankTransaction);
            commands.AddCommands(paymentOrderItemBuilder.BuildCreditorPaymentDraft());

            yield return commands;
        }
    }
}
