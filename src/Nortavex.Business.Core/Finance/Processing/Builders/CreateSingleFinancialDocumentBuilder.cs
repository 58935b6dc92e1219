/*
 * Turns one bank transaction into a new financial document with a single debit line and a single
 * credit line, then ties the statement item to it. The constructor rejects the account pair or the
 * tax placement before it stores any data. Build yields two command batches. The first creates the
 * document from the transaction's amount, currency, computed rate and processing date. The second
 * relates the statement item to that creating command and marks the item linked, so the second
 * batch depends on the first.
 */
namespace Nortavex.Business.Finance.Processing.Builders
{
    using System;
    using System.Collections.Generic;
    using Commands;
    using Structures;
    using Utils;

    public class CreateSingleFinancialDocumentBuilder : BuilderBase
    {
        private FinancialDocumentItemData DebitItemData { get; }

        private FinancialDocumentItemData CreditItemData { get; }

        public long CompanySiteId { get; }

        public string Text { get; }

        public long TaxcodeId { get; }

        public long TaxcodeAccountingSideId { get; }

        public CreateSingleFinancialDocumentBuilder(
            IDataLoader loader,
            IBankTransaction bankTransaction,
            FinancialDocumentItemData debitItemData,
            FinancialDocumentItemData creditItemData,
            long companySiteId,
            string text)
            : base(loader, bankTransaction)
        {
            // Check to see if the individual body and headerAccounts are allowed to be combined
            var validator = new FinancialDocumentFinancialAccountValidator();

            // The validator judges the two accounts against the bank transaction, and a rejected
            // pair stops construction.
            if (!validator.AreAccountsValid(bankTransaction, debitItemData.FinancialAccountId, creditItemData.FinancialAccountId))
            {
                throw new ArgumentException("Debit / Credit financial account validation failed");
            }

            // A tax code of zero means no tax, so at most one side may carry one: debit 5 with
            // credit 0 passes, but debit 5 with credit 7 throws.
            if (debitItemData.TaxcodeId != 0 && creditItemData.TaxcodeId != 0)
            {
                throw new ArgumentException("Tax can be defined either on the debit or credit side");
            }

            this.DebitItemData = debitItemData;
            this.CreditItemData = creditItemData;
            this.CompanySiteId = companySiteId;
            this.Text = text;
        }

        public override IEnumerable<CommandCollection> Build()
        {
            var commands = new CommandCollection();
            var calculator = new BankTransactionCurrencyRateCalculator();
            var currencyCalculator = this.Loader.GetCurrencyCalculator();
            // The rate comes from the transaction combined with the loader's currency calculator,
            // and it is stored on the command.
            var bankTransactionExchRate = calculator.GetCurrencyRate(this.BankTransaction, currencyCalculator);

            // The bank account's own site wins when it is non-zero; for example, bank site 0 with
            // a constructor argument of 12 gives site 12.
            var createFinancialDocumentCommand = new CreateSingleFinancialDocumentCommand
            {
                CompanyId = this.BankTransaction.BankAccount.CompanyId,
                CompanySiteId = this.BankTransaction.BankAccount.CompanySiteId != 0 ? this.BankTransaction.BankAccount.CompanySiteId : this.CompanySiteId,
                Amount = this.BankTransaction.Amount,
                CurrencyId = this.BankTransaction.TransactionCurrencyId,
                CurrencyRate = bankTransactionExchRate,
                DocumentDate = BankTransactionDateHelper.GetDateForProcessing(this.BankTransaction),
                Text = this.Text,
                DebitDocumentItemData = this.DebitItemData,
                CreditDocumentItemData = this.CreditItemData
            };

            commands.AddCommand(createFinancialDocumentCommand);

            // Build is an iterator, so nothing after this yield runs until the caller asks for the
            // next batch.
            yield return commands;

            commands = new CommandCollection();
            // The relation receives the creating command object itself, not a document id.
            commands.AddCommand(new CreateTransactionRelationToFinancialDocumentCommand(this.BankTransaction.FinancialStatementItemId, createFinancialDocumentCommand));
            commands.AddCommand(new SetFinancialStatementItemLinkedCommand(this.BankTransaction.FinancialStatementItemId));

            yield return commands;
        }
    }
}
