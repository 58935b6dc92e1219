/*
 * Debtor variant of UpdateDocumentExchangeRateBuilder. The base decides whether the rate changes
 * and in what order commands run; these overrides supply only the debtor rate and status commands,
 * keyed by the document id.
 */
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Builders
{
    public class UpdateDebtorDocumentExchangeRateBuilder : UpdateDocumentExchangeRateBuilder
    {
        public UpdateDebtorDocumentExchangeRateBuilder(IDataLoader loader, IBankTransaction bankTransaction, DocumentData document) : base(loader, bankTransaction, document)
        {
        }

        protected override ICommand CreateSetDocumentExchangeRateCommand(decimal inputCurrencyRate, decimal rate)
        {
            return new SetDebtorDocumentExchangeRateCommand(Document.DocumentId, inputCurrencyRate, rate);
        }

        protected override ICommand CreateSetDocumentStatusCommand(DocumentEditStatus status)
        {
            return new SetDebtorDocumentStatusCommand(Document.DocumentId, status);
        }
    }
}
