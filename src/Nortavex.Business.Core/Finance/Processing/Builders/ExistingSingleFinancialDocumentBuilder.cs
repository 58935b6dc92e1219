/*
 * Matches a bank transaction to one financial document that already exists, then yields the
 * commands that link the two. The constructor loads the document and rejects it with an exception
 * if any check fails. The checks are: currency, amount and processing date must equal the
 * transaction's; the debit and credit accounts must pass
 * FinancialDocumentFinancialAccountValidator; and when the transaction currency differs from the
 * bank account currency, the document rate must equal the bank-derived rate. All checks run on
 * construction, so Build does no validation of its own.
 */
using System;
using System.Collections.Generic;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;
using Nortavex.Business.Finance.Processing.Utils;

namespace Nortavex.Business.Finance.Processing.Builders
{
    public class ExistingSingleFinancialDocumentBuilder : BuilderBase
    {
        public FinancialDocumentData FinancialDocument { get; }

        public ExistingSingleFinancialDocumentBuilder(IDataLoader loader, IBankTransaction bankTransaction, long financialDocumentId) 
            : base(loader, bankTransaction)
        {
            var financialDocument = loader.LoadFinancialDocument(financialDocumentId);

            if (bankTransaction.TransactionCurrencyId != financialDocument.CurrencyId)
            {
                throw new ArgumentException("Financial document has different currency than transaction currency");
            }

            if (bankTransaction.Amount != financialDocument.Amount)
            {
                throw new ArgumentException("Financial document has different amount than transaction currency");
            }

            if (bankTransaction.GetDateForProcessing() != financialDocument.DocumentDate)
            {
                throw new ArgumentException("Financial document has different date than transaction");
            }

            var validator = new FinancialDocumentFinancialAccountValidator();
            // AreAccountsValid throws instead of returning false when either account is 0 or both
            // are equal. That case surfaces as its own ArgumentException rather than the one
            // below.
            if (!validator.AreAccountsValid(bankTransaction, financialDocument.DebitFinancialAccountId, financialDocument.CreditFinancialAccountId))
            {
                throw new ArgumentException("Debit / Credit financial account validation failed");
            }

            // The rate is checked only when the transaction currency differs from the bank account
            // currency. Otherwise the document rate is not compared at all.
            if (bankTransaction.TransactionCurrencyId != bankTransaction.BankAccount.CurrencyId)
            {
                var calculator = new BankTransactionCurrencyRateCalculator();
                var rate = calculator.GetCurrencyRate(bankTransaction, Loader.GetCurrencyCalculator());
                // This is an exact decimal comparison. Any difference raises the localizable error
                // asking for a manual rate update before matching.
                if (financialDocument.CurrencyRate != rate)
                {
                    var ex = new LocalizableException("FinancialDocumentRateNotUpdated",
                        "Existing document [{documentNumber}] currency exchange rate [{documentRate:f9}] differs from the exchange rate provided by the bank [{transactionRate:f9}]. Please update exchange rate manually before matching.");
                    ex.LocalizableMessage.SetInt32("documentNumber", financialDocument.DocumentNumber);
                    ex.LocalizableMessage.SetDecimal("documentRate", financialDocument.CurrencyRate);
                    ex.LocalizableMessage.SetDecimal("transactionRate", rate);
                    throw ex;
                }
            }

            FinancialDocument = financialDocument;
        }

        public override IEnumerable<CommandCollection> Build()
        {
            CommandCollection commands = new CommandCollection();
            // Both commands share one collection and are keyed by the statement item id: the
            // relation to the document first, then the linked flag.
            commands.AddCommand(new CreateTransactionRelationToFinancialDocumentCommand(BankTransaction.FinancialStatementItemId, FinancialDocument));
            commands.AddCommand(new SetFinancialStatementItemLinkedCommand(BankTransaction.FinancialStatementItemId));
            yield return commands;
        }
    }
}
