/*
 * Finds open documents whose counterparty name matches the statement item and turns each one into
 * processing builders for manual matching. Create reads the name and queries the loader by name,
 * bank account, currency and transaction type. It then narrows the documents: payments and refunds
 * must match the amount exactly, other documents must cover the amount, the closest amounts come
 * first, and the list is capped. Each remaining document is mapped to zero, one or two builders by
 * its runtime type.
 */
using Nortavex.Business.Finance.Processing.Builders;
using Nortavex.Business.Finance.Processing.Structures;
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Business.Finance.Processing.BuilderFactories
{
    public class BuilderFactoryByCounterPartyName : IBuilderFactory
    {
        private readonly IDataLoader loader;

        /// <summary>
        /// Caps how many documents survive sorting. It comes from the constructor.
        /// </summary>
        private int MaxDocumentCount { get; }

        /// <summary>
        /// This factory is always Manual, so the automatic matcher never picks it up.
        /// </summary>
        public BuilderFactoryMode Mode => BuilderFactoryMode.Manual;

        /// <summary>
        /// Runs after the reference factory, whose Order is 20.
        /// </summary>
        public int Order => 30;
        /// <summary>
        /// False, so the manual matcher goes on to later factories even when this one yields
        /// builders.
        /// </summary>
        public bool IsSearchByReference => false;
        public string CaptionKey => "SearchingDocumentsByCounterPartyName";

        public BuilderFactoryByCounterPartyName(IDataLoader loader, int maxDocumentCount)
        {
            this.loader = loader;
            MaxDocumentCount = maxDocumentCount;
        }

        public IEnumerable<IProcessingBuilder> Create(FinancialStatementItem item)
        {
            string searchPattern = item.GetCounterPartyName();

            // A missing name, or the placeholder text in any letter case, gives no results, so
            // those items are never matched by name.
            if (string.IsNullOrEmpty(searchPattern) || "Not provided".Equals(searchPattern, System.StringComparison.InvariantCultureIgnoreCase))
                return Enumerable.Empty<IProcessingBuilder>();

            var documents = loader.FindDocumentsByCounterPartyName(searchPattern, item.BankAccount.Id, item.TransactionCurrencyId, item.TransactionType);

            if (!documents.Any())
                return Enumerable.Empty<IProcessingBuilder>();

            // Example: item amount 100 and invoices of 90, 150 and 100 keep 100 (difference 0),
            // then 150 (difference 50), and 90 is dropped. With MaxDocumentCount 1, only the 100
            // invoice remains.
            documents = FilterDocuments(documents, item)
                .Where(x => x.Amount >= item.Amount)
                .OrderBy(x => x.Amount - item.Amount)
                .Take(MaxDocumentCount)
                .ToList();

            // SelectMany is lazy, so builders are created only when the result is enumerated.
            // Invoices can add two builders each, so the builder count may exceed
            // MaxDocumentCount.
            return documents.SelectMany(x=>CreateBuildersForDocument(x, item));
        }

        private IEnumerable<IProcessingBuilder> CreateBuildersForDocument(DocumentData document, FinancialStatementItem item)
        {
            // Types with no case here, CreditorRefund among them, produce no builders even though
            // FilterDocuments lets them through.
            switch (document)
            {
                // An uncleared invoice gets a create-payment builder. TryCreate may also add an
                // existing-payment builder, so one invoice can yield zero, one or two builders.
                case CreditorInvoice invoice:
                    {
                        //Create new payment for invoice
                        if (!invoice.IsCleared)
                            yield return new CreditorInvoiceCreatePaymentBuilder(loader, item, invoice);

                        //Cleared invoice with the same amount - merge to payment and do not create a new one
                        var existingPaymentBuilder = CreditorInvoiceExistingPaymentBuilder.TryCreate(loader, item, invoice);
                        if (existingPaymentBuilder != null)
                            yield return existingPaymentBuilder;
                    }
                    break;
                case CreditorPayment payment:
                    {
                        yield return new ExistingCreditorPaymentBuilder(loader, item, payment);
                    }
                    break;
                // Credit notes only yield a refund builder while uncleared. There is no
                // existing-refund path.
                case DebtorCreditNote creditNote:
                    {
                        //Create new refund for credit note
                        if (!creditNote.IsCleared)
                            yield return new DebtorCreditNoteCreateRefundBuilder(loader, item, creditNote);
                    }
                    break;
                case DebtorRefund refund:
                    {
                        yield return new ExistingDebtorRefundBuilder(loader, item, refund);
                    }
                    break;
                case DebtorInvoice invoice:
                    {
                        //Create new payment for invoice
                        if (!invoice.IsCleared)
                            yield return new DebtorInvoiceCreatePaymentBuilder(loader, item, invoice);

                        //Cleared invoice with the same amount - merge to payment and do not create a new one
                        var existingPaymentBuilder = DebtorInvoiceExistingPaymentBuilder.TryCreate(loader, item, invoice);
                        if (existingPaymentBuilder != null)
                            yield return existingPaymentBuilder;
                    }
                    break;
                case DebtorPayment payment:
                    {
                        yield return new ExistingDebtorPaymentBuilder(loader, item, payment);
                    }
                    break;
            }
        }

        private IEnumerable<DocumentData> FilterDocuments(IEnumerable<DocumentData> documents, FinancialStatementItem item)
        {
            foreach (var document in documents)
            {
                switch (document)
                {
                    //Filter out payments and refunds with different amounts
                    case CreditorPayment _:
                    case DebtorRefund _:
                    case DebtorPayment _:
                    case CreditorRefund _:
                        // Payments and refunds pass only with an exact amount match. Every other
                        // document type falls through to the yield after the switch.
                        if (document.Amount != item.Amount) continue;
                        else
                        {
                            yield return document;
                            continue;
                        }
                }
                yield return document;
            }
        }
    }
}
