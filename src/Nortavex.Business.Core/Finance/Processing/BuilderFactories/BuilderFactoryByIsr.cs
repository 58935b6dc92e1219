/*
 * Matches incoming credit transactions to debtor invoices through the document id encoded in an
 * ISR or QR creditor reference. Create yields nothing unless the item is a credit, the reference
 * type is Isr or Qr, the bank transaction code is in the accepted set, and a document id can be
 * parsed. A parsed id that loads no document throws, and so does any document other than a
 * DebtorInvoice. Mode is chosen at construction, so the same class can serve either matcher, and
 * IsSearchByReference tells the manual matcher to stop once this factory yields.
 */
using Nortavex.Business.Finance.CashManagement;
using Nortavex.Business.Finance.Processing.Builders;
using Nortavex.Business.Finance.Processing.Structures;
using Nortavex.Common.Payments.CustomerCreditTransferInitiation.Helpers;
using System;
using System.Collections.Generic;

namespace Nortavex.Business.Finance.Processing.BuilderFactories
{
    public class BuilderFactoryByIsr : IBuilderFactory
    {
        private readonly IDataLoader loader;

        /// <summary>
        /// Set by the constructor. It decides which matcher uses the instance and whether the
        /// existing-payment path runs.
        /// </summary>
        public BuilderFactoryMode Mode { get; }

        public int Order => 20;
        public bool IsSearchByReference => true;
        public string CaptionKey => "SearchingDocumentsByIsr";

        public BuilderFactoryByIsr(IDataLoader loader, BuilderFactoryMode mode)
        {
            this.loader = loader;
            Mode = mode;
        }

        public IEnumerable<IProcessingBuilder> Create(FinancialStatementItem item)
        {
            // Create is an iterator, so these checks and the exceptions below run only when the
            // result is enumerated.
            if (item.TransactionType != BankTransactionType.Credit)
                yield break;

            if (item.CreditorReferenceInformationType != CreditorReferenceType.Isr && item.CreditorReferenceInformationType != CreditorReferenceType.Qr)
                yield break;

            if (!IsBankTransactionCodeMatchedAutomatically(item.BankTransactionCode))
                yield break;

            if (!IsrFormatHelper.GetDocumentIdFromIsrReferenceNumber(item.CreditorReferenceInformation, out long documentId))
                yield break;

            // Throws instead of returning no match, because a valid id without a document counts
            // as inconsistent data.
            var document = loader.LoadDocumentData(documentId) ?? throw new InvalidOperationException(string.Format("Financial statement creditor reference information [{0}] contains a valid document id [{1}], but no document can be loaded by this id.", item.CreditorReferenceInformation, documentId));
            switch (document)
            {
                case DebtorInvoice invoice:
                    {
                        //Create new payment for invoice
                        if (!invoice.IsCleared)
                            yield return new DebtorInvoiceCreatePaymentBuilder(loader, item, invoice);

                        //Cleared invoice with the same amount - merge to payment and do not create a new one
                        if (Mode != BuilderFactoryMode.Manual)
                        {
                            // Runs only outside Manual mode. If the existing payment is already
                            // linked to a statement item, a builder that creates a new payment for
                            // the cleared invoice is yielded instead of merging.
                            DebtorInvoiceExistingPaymentBuilder existingPaymentBuilder = DebtorInvoiceExistingPaymentBuilder.TryCreate(loader, item, invoice);
                            if (existingPaymentBuilder != null)
                            {
                                if (!existingPaymentBuilder.Payment.HasFinancialStatementItemRelation)
                                {
                                    yield return existingPaymentBuilder;
                                }
                                else
                                {
                                    yield return new ClearedDebtorInvoiceCreatePaymentBuilder(loader, item, invoice);
                                }
                            }
                        }
                    }
                    break;
                // Any non-invoice document throws NotImplementedException rather than being
                // skipped.
                default: throw new NotImplementedException(string.Format("Document of type [{0}] is not supported in isr reference number scenario", document.GetType()));
            }
        }

        /// <summary>
        /// The accepted codes, compared exactly and case-sensitively by the default string
        /// comparer.
        /// </summary>
        private static readonly HashSet<string> bankTransactionCodesToMatch = new HashSet<string>()
        {
            "ICDTAUTT",
            "ICDTDMCT",
            "ICDTESCT",
            "ICDTVCOM",
            "RCDTAUTT",
            "RCDTDMCT",
            "RCDTVCOM",
            "RCDTESCT"
        };

        /// <summary>
        /// Null or empty codes give false. Otherwise the code is trimmed and cut at the first
        /// space. For example, "  RCDTESCT extra" becomes "RCDTESCT" and is accepted, while
        /// lowercase "rcdtesct" is not.
        /// </summary>
        private static bool IsBankTransactionCodeMatchedAutomatically(string bankTransactionCode)
        {
            if (string.IsNullOrEmpty(bankTransactionCode))
                return false;

            bankTransactionCode = bankTransactionCode.Trim();

            var indexofSpace = bankTransactionCode.IndexOf(" ", StringComparison.InvariantCultureIgnoreCase);
            if (indexofSpace > -1)
            {
                bankTransactionCode = bankTransactionCode.Substring(0, indexofSpace);
            }

            return bankTransactionCodesToMatch.Contains(bankTransactionCode);
        }
    }
}
