/*
 * Turns one financial statement item into processing builders when its unique identifier parses to
 * a document id. Only debit items are considered. The id is read from item.UniqId, the document is
 * loaded through the data loader, and the document's runtime type picks the builder. Create is an
 * iterator, so the load and both exceptions happen only when the caller enumerates the result.
 * Mode decides whether documents that are already cleared may still be linked.
 */
using System;
using System.Collections.Generic;
using Nortavex.Business.Finance.Processing.Builders;
using Nortavex.Business.Finance.Processing.Structures;
using Nortavex.Common.Payments.CustomerCreditTransferInitiation.Helpers;

namespace Nortavex.Business.Finance.Processing.BuilderFactories
{
    public class BuilderFactoryByEndToEndId : IBuilderFactory
    {
        private readonly IDataLoader loader;
        public BuilderFactoryMode Mode { get; }

        public int Order => 10;

        public bool IsSearchByReference => true;

        public string CaptionKey => "SearchingDocumentsByEndToEndId";

        public BuilderFactoryByEndToEndId(IDataLoader loader, BuilderFactoryMode mode)
        {
            this.loader = loader;
            Mode = mode;
        }

        public IEnumerable<IProcessingBuilder> Create(Nortavex.Business.Finance.Processing.Structures.FinancialStatementItem item)
        {
            // Credit items give an empty sequence; nothing is parsed or loaded for them.
            if (item.TransactionType != Nortavex.Business.Finance.CashManagement.BankTransactionType.Debit)
                yield break;

            // Contains valid id - we are fine
            if (!IdConversionHelper.SwiftStringToDocumentId(item.UniqId, out long invoiceId))
                yield break;

            var documentData = loader.LoadDocumentData(invoiceId); // Contains id but is invalid - we should fail
            // An id that parses but has no stored document is an error. An id that does not parse
            // only gives an empty sequence.
            if (documentData == null)
                throw new InvalidOperationException(
                    $"Financial statement identifier [{item.UniqId}] contains a valid document id [{invoiceId}], but no document can be loaded by this id.");

            switch (documentData)
            {
                case CreditorInvoice invoice:
                    // An uncleared invoice yields a create-payment builder, then falls through to
                    // the existing-payment lookup below, so one item can produce two alternative
                    // builders.
                    if (!invoice.IsCleared)
                        yield return new CreditorInvoiceCreatePaymentBuilder(loader, item, invoice);
                    else
                    {
                        // A cleared invoice never gets a create builder. In SkipLinkToCleared mode
                        // it gets nothing; in any other mode only the existing-payment lookup is
                        // tried.
                        if (Mode == BuilderFactoryMode.SkipLinkToCleared)
                            yield break;
                    }
                    var builder = CreditorInvoiceExistingPaymentBuilder.TryCreate(loader, item, invoice);
                    // TryCreate may return null. A payment already related to a statement item is
                    // not offered again.
                    if (builder != null && !builder.Payment.HasFinancialStatementItemRelation)
                        yield return builder;
                    yield break;

                case CreditorPaymentDraft draft:
                    yield return new CreditorPaymentDraftBuilder(loader, item, draft);
                    yield break;

                case DebtorRefund refund:
                    if (refund.IsCleared)
                    {
                        // A cleared refund is still linked unless the mode asks to skip cleared
                        // documents.
                        if (Mode == BuilderFactoryMode.SkipLinkToCleared)
                            yield break;
                    }
                    yield return new ExistingDebtorRefundBuilder(loader, item, refund);
                    yield break;
            }
            // Reached only for a document type no case matches, because every case ends in yield
            // break.
            throw new NotImplementedException($"Document of type [{documentData.GetType()}] is not supported in endtoend id scenario");
        }
    }
}
