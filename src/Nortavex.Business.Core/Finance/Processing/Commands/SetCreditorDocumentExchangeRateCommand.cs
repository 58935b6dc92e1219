/*
 * Creditor variant of the exchange-rate command; it passes all values unchanged to the base.
 */
namespace Nortavex.Business.Finance.Processing.Commands
{
    public class SetCreditorDocumentExchangeRateCommand : SetDocumentExchangeRateCommand
    {
        public SetCreditorDocumentExchangeRateCommand(long documentId, decimal inputCurrencyRate, decimal bankAccountCurrencyRate)
            : base(documentId, inputCurrencyRate, bankAccountCurrencyRate)
        {
        }
    }
}
