/*
 * Command setting a document's input currency rate and bank account currency rate. It is the base
 * of the creditor and debtor variants, and it can also be instantiated directly.
 */
namespace Nortavex.Business.Finance.Processing.Commands
{
    public class SetDocumentExchangeRateCommand : ICommand
    {
        public long DocumentId { get; }

        public decimal InputCurrencyRate { get; }
        public decimal BankAccountCurrencyRate { get; }

        public SetDocumentExchangeRateCommand(long documentId, decimal inputCurrencyRate, decimal bankAccountCurrencyRate)
        {
            this.DocumentId = documentId;
            this.InputCurrencyRate = inputCurrencyRate;
            this.BankAccountCurrencyRate = bankAccountCurrencyRate;
        }
    }
}
