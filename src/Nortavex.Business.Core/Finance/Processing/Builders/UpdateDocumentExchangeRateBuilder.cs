/*
 * Produces the commands that bring a document's exchange rate in line with the rate derived from a
 * bank transaction. The concrete rate and status commands are left to subclasses. Build returns
 * null when no update applies: the document is in company currency, the transaction is in the bank
 * account's currency, or the rate already matches and the bank-account rate is zero. A cleared
 * document whose rate differs raises a localizable exception instead of being changed.
 */
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;
using Nortavex.Business.Finance.Processing.Utils;

namespace Nortavex.Business.Finance.Processing.Builders
{
    public abstract class UpdateDocumentExchangeRateBuilder
    {
        protected abstract ICommand CreateSetDocumentStatusCommand(DocumentEditStatus status);
        protected abstract ICommand CreateSetDocumentExchangeRateCommand(decimal inputCurrencyRate, decimal rate);

        private IDataLoader Loader { get; }
        public IBankTransaction BankTransaction { get; }
        public DocumentData Document { get; }

        public UpdateDocumentExchangeRateBuilder(IDataLoader loader, IBankTransaction bankTransaction, DocumentData document)
        {
            Loader = loader;
            BankTransaction = bankTransaction;
            Document = document;
        }

        /// <summary>
        /// Callers must handle a null result, which means there are no commands to run.
        /// </summary>
        public CommandCollection Build()
        {
            if (Document.CompanyCurrencyId == Document.CurrencyId)
            {
                return null;
            }

            if (BankTransaction.BankAccount.CurrencyId == BankTransaction.TransactionCurrencyId)
            {
                return null;
            }

            var calculator = new BankTransactionCurrencyRateCalculator();
            var currencyCalculator = Loader.GetCurrencyCalculator();
            var rate = calculator.GetCurrencyRate(BankTransaction, currencyCalculator);
            var inputCurrencyRate = calculator.GetBankAccountCurrencyRate(BankTransaction, currencyCalculator);

            // Both conditions are needed to skip. A matching rate with a non-zero bank-account
            // rate still produces update commands.
            if (rate == Document.CurrencyRate && inputCurrencyRate == 0)
            {
                return null;
            }

            // This check comes after the equality test, so a cleared document whose rate already
            // matches passes without error.
            if (Document.IsCleared)
            {
                var ex = new LocalizableException("ExistingDocumentRateNotUpdated",
                    "Existing document [{documentNumber}] currency exchange  rate  [{documentRate:f9}] differs from the exchange rate provided by the bank [{transactionRate:f9}]. Can not update the rate automatically because the document is closed. Open document manually to allow rate update.");
                ex.LocalizableMessage.SetString("documentNumber", Document.DocumentNumber);
                ex.LocalizableMessage.SetDecimal("documentRate", Document.CurrencyRate);
                ex.LocalizableMessage.SetDecimal("transactionRate", rate);
                throw ex;
            }

            return CreateSetDocumentRateCommands(rate, inputCurrencyRate);
        }

        private CommandCollection CreateSetDocumentRateCommands(decimal rate, decimal inputCurrencyRate)
        {
            var commandCollection = new CommandCollection();

            // A document that is not read-only is set to InProcess before the rate command and
            // back to Released after it. A read-only document gets only the rate command.
            if (Document.DocumentStatus != DocumentEditStatus.ReadOnly)
            {
                commandCollection.AddCommand(CreateSetDocumentStatusCommand(DocumentEditStatus.InProcess));
            }

            commandCollection.AddCommand(
                CreateSetDocumentExchangeRateCommand(rate, inputCurrencyRate));

            if (Document.DocumentStatus != DocumentEditStatus.ReadOnly)
            {
                commandCollection.AddCommand(CreateSetDocumentStatusCommand(DocumentEditStatus.Released));
            }

            return commandCollection;
        }
    }
}
