/*
 * Turns one bank statement line and a chosen existing document into menu entries, each pairing an
 * AddBuilderMenu with the BuilderModel that will carry out the match. GetBuilderModels picks the
 * credit or debit set from the line's transaction type, and each set then branches on the
 * document's object id. Invoices and credit notes give a CreateFromDocument entry whose builder
 * makes a new payment or refund. Existing payments and refunds give a MatchToDocument entry only
 * when their builder can be constructed. The loader and statement line passed to the constructor
 * are shared by every builder made here.
 */
using System.Collections.Generic;
using OblaTec.BW2Browser;
using Nortavex.ObjectModel;
using static Nortavex.Business.Constants.Purchase;
using Nortavex.Business.Finance.CashManagement;
using Nortavex.Business.Finance.Processing.Builders;
using Nortavex.Business.Finance.Processing.Structures;
using static Nortavex.Business.Constants.Sales;

namespace Nortavex.Business.Finance.Processing.ManualMatching
{
    /// <summary>
    /// Builds the match menu entries for one bank statement line against a chosen existing
    /// document.
    /// </summary>
    public class ExistingDocumentAddBuilderMenus
    {
        /// <summary>
        /// Keys in this block go with entries built for credit lines; the block below goes with
        /// debit lines.
        /// </summary>
        private const string AddCreatePaymentForDebtorInvoiceBuilderMenuKey = "PopupAddCreatePaymentForDebtorInvoiceBuilder";
        private const string AddCreateRefundForCreditorCreditNoteBuilderMenuKey = "PopupAddCreateRefundForCreditorCreditNoteBuilder";
        private const string AddDebtorPaymentMatchBuilderMenuKey = "PopupAddDebtorPaymentMatchBuilder";
        private const string AddCreditorRefundMatchBuilderMenuKey = "PopupAddCreditorRefundMatchBuilder";

        private const string AddCreatePaymentForCreditorInvoiceBuilderMenuKey = "PopupAddCreatePaymentForCreditorInvoiceBuilder";
        private const string AddCreateRefundForDebtorCreditNoteBuilderMenuKey = "PopupAddCreateRefundForDebtorCreditNoteBuilder";
        private const string AddCreditorPaymentMatchBuildeMenuKey = "PopupAddCreditorPaymentMatchBuilder";
        private const string AddDebtorRefundMatchBuilderMenuKey = "PopupAddDebtorRefundMatchBuilder";

        /// <summary>
        /// Set once in the constructor and handed to every builder, so all entries from one
        /// instance refer to the same statement line.
        /// </summary>
        protected readonly FinancialStatementItem financialStatementItem;
        protected readonly IDataLoader loader;

        /// <summary>
        /// Neither argument is checked for null; a null line fails when GetBuilderModels reads its
        /// transaction type, and a null loader fails when a document is loaded.
        /// </summary>
        public ExistingDocumentAddBuilderMenus(IDataLoader loader, FinancialStatementItem financialStatementItem)
        {
            this.loader = loader;
            this.financialStatementItem = financialStatementItem;
        }

        /// <summary>
        /// Both branches are iterator methods, so no document is loaded until the result is
        /// enumerated, and load or cast errors surface there rather than at this call. A document
        /// type that neither branch handles gives an empty sequence.
        /// </summary>
        public IEnumerable<(AddBuilderMenu, BuilderModel)> GetBuilderModels(ItemUniqueId documentId)
        {
            // Credit lines are money received, and debit lines are money paid out. Every type
            // other than Credit goes to the debit set.
            if (financialStatementItem.TransactionType == BankTransactionType.Credit)
                return GetCreditBuilderModels(documentId);
            else
                return GetDebitBuilderModels(documentId);
        }

        /// <summary>
        /// Yields at most one entry. Document types that are not handled yield nothing.
        /// </summary>
        private IEnumerable<(AddBuilderMenu, BuilderModel)> GetCreditBuilderModels(ItemUniqueId documentId)
        {
            // Sales and purchase constants share the name Objects, so each check uses the full
            // namespace.
            if (documentId.Boid == Nortavex.Business.Constants.Sales.Objects.Invoice.Id) {
                // A hard cast, so data of another type throws and is not caught here; the error
                // reaches whoever enumerates the result.
                var debtorInvoice = (DebtorInvoice) loader.LoadDocumentData(documentId.Id);

                // This builder is made outside any try, so unlike the existing-document entries,
                // its failure propagates instead of hiding the entry.
                var builder = new DebtorInvoiceCreatePaymentBuilder(loader, this.financialStatementItem, debtorInvoice);
                var builderModel = new BuilderModel(builder);

                // The menu text is the builder's own caption, translated, so the entry and the
                // builder it runs describe the same action.
                yield return (
                    new AddBuilderMenu(
                        AddCreatePaymentForDebtorInvoiceBuilderMenuKey,
                        LocalizableMessageTranslator.Translate(builderModel.Caption),
                        "logsalesinvoice",
                        AddBuilderMenuType.CreateFromDocument),
                    builderModel);
            } else if (documentId.Boid == Nortavex.Business.Constants.Sales.Objects.Payment.Id) {
                var builderEntry = GetExistingDebtorPaymentBuilderEntry(documentId);
                // A null menu means the builder could not be made, so nothing is offered for this
                // document.
                if (builderEntry.Item1 != null) {
                    yield return builderEntry;
                }
            } else if (documentId.Boid == Nortavex.Business.Constants.Purchase.Objects.Refund.Id) {
                // Same null check as the payment branch: a refund whose builder fails is left out.
                var builderEntry = GetExistingCreditorRefundBuilderEntry(documentId);
                if (builderEntry.Item1 != null) {
                    yield return builderEntry;
                }
            }
        }

        /// <summary>
        /// Yields at most one entry, and nothing for a document type not listed.
        /// </summary>
        private IEnumerable<(AddBuilderMenu, BuilderModel)> GetDebitBuilderModels(ItemUniqueId documentId)
        {
            // Supplier invoices, customer credit notes, supplier payments and customer refunds are
            // the money-out documents offered for debit lines.
            if (documentId.Boid == Nortavex.Business.Constants.Purchase.Objects.Invoice.Id) {
                var creditorInvoice = (CreditorInvoice) loader.LoadDocumentData(documentId.Id);

                // Created without a try, as for customer invoices, so builder errors propagate.
                var builder = new CreditorInvoiceCreatePaymentBuilder(loader, this.financialStatementItem, creditorInvoice);
                var builderModel = new BuilderModel(builder);

                yield return (
                    new AddBuilderMenu(
                        AddCreatePaymentForCreditorInvoiceBuilderMenuKey,
                        LocalizableMessageTranslator.Translate(builderModel.Caption),
                        "finpayablespayable",
                        AddBuilderMenuType.CreateFromDocument),
                    builderModel);
            } else if (documentId.Boid == Nortavex.Business.Constants.Sales.Objects.CreditNote.Id) {
                DebtorCreditNote debtorCreditNote = (DebtorCreditNote) loader.LoadDocumentData(documentId.Id);
                // Like the other create builders, it receives the shared loader and statement line
                // along with the loaded credit note.
                var builder = new DebtorCreditNoteCreateRefundBuilder(loader, financialStatementItem, debtorCreditNote);
                var builderModel = new BuilderModel(builder);

                yield return (
                    new AddBuilderMenu(
                        AddCreateRefundForDebtorCreditNoteBuilderMenuKey,
                        LocalizableMessageTranslator.Translate(builderModel.Caption),
                        "finpayablespayable",
                        AddBuilderMenuType.CreateFromDocument),
                    builderModel);
            } else if (documentId.Boid == Nortavex.Business.Constants.Purchase.Objects.Payment.Id) {
                // Item1 is null only when the builder failed, so checking it alone is enough to
                // skip the entry.
                var builderEntry = GetExistingCreditorPaymentBuilderEntry(documentId);
                if (builderEntry.Item1 != null) {
                    yield return builderEntry;
                }
            } else if (documentId.Boid == Nortavex.Business.Constants.Sales.Objects.Refund.Id) {
                var builderEntry = this.GetExistingDebtorRefundBuilderEntry(documentId);
                if (builderEntry.Item1 != null) {
                    yield return builderEntry;
                }
            }
        }

        /// <summary>
        /// Returns (null, null) when the builder throws, so a document that cannot be matched is
        /// hidden instead of failing the menu. The load and cast are outside the try, so their
        /// errors still propagate.
        /// </summary>
        private (AddBuilderMenu, BuilderModel) GetExistingDebtorPaymentBuilderEntry(ItemUniqueId documentId)
        {
            // Loaded and cast before the try, so a wrongly typed document still throws to the
            // caller.
            var debtorPayment = (DebtorPayment)loader.LoadDocumentData(documentId.Id);

            // Every exception from the constructor is swallowed, including ones not caused by a
            // mismatch.
            ExistingDebtorPaymentBuilder builder;
            try {
                // Only the constructor's outcome decides whether this payment is offered; no other
                // check is made here.
                builder = new ExistingDebtorPaymentBuilder(loader, this.financialStatementItem, debtorPayment);
            } catch (System.Exception) {
                // Both parts are null, and callers test only Item1.
                return (null, null);
            }

            var builderModel = new BuilderModel(builder);

            return (
                new AddBuilderMenu(
                    AddDebtorPaymentMatchBuilderMenuKey,
                    LocalizableMessageTranslator.Translate(builderModel.Caption),
                    "finreceivablespayment",
                    AddBuilderMenuType.MatchToDocument),
                builderModel);
        }

        /// <summary>
        /// Credit-line match entry for an existing supplier refund; a builder failure returns
        /// (null, null), as with the payments.
        /// </summary>
        private (AddBuilderMenu, BuilderModel) GetExistingCreditorRefundBuilderEntry(ItemUniqueId documentId)
        {
            var creditorRefund = (CreditorRefund)loader.LoadDocumentData(documentId.Id);

            ExistingCreditorRefundBuilder builder;
            try {
                // Any exception here hides the refund rather than failing the whole menu.
                builder = new ExistingCreditorRefundBuilder(loader, financialStatementItem, creditorRefund);
            } catch (System.Exception) {
                // Returning early means no BuilderModel is built around a builder that was never
                // created.
                return (null, null);
            }

            var builderModel = new BuilderModel(builder);

            return (
                new AddBuilderMenu(
                    AddCreditorRefundMatchBuilderMenuKey,
                    LocalizableMessageTranslator.Translate(builderModel.Caption),
                    "finreceivablesrepayment",
                    AddBuilderMenuType.MatchToDocument),
                builderModel);
        }

        /// <summary>
        /// Same rule as the customer payment entry: a builder failure gives (null, null).
        /// </summary>
        private (AddBuilderMenu, BuilderModel) GetExistingCreditorPaymentBuilderEntry(ItemUniqueId documentId)
        {
            // Load and cast stay outside the try, so their errors still propagate.
            var creditorPayment = (CreditorPayment)loader.LoadDocumentData(documentId.Id);

            ExistingCreditorPaymentBuilder builder;
            try {
                builder = new ExistingCreditorPaymentBuilder(loader, financialStatementItem, creditorPayment);
            } catch (System.Exception) {
                return (null, null);
            }

            var builderModel = new BuilderModel(builder);

            return (
                new AddBuilderMenu(
                    AddCreditorPaymentMatchBuildeMenuKey,
                    LocalizableMessageTranslator.Translate(builderModel.Caption),
                    "finpayablespayment",
                    AddBuilderMenuType.MatchToDocument),
                builderModel);
        }

        /// <summary>
        /// Same rule: a builder failure hides the refund entry.
        /// </summary>
        private (AddBuilderMenu, BuilderModel) GetExistingDebtorRefundBuilderEntry(ItemUniqueId documentId)
        {
            // As in the other entry methods, only the builder constructor is guarded; this load is
            // not.
            var debtorRefund = (DebtorRefund)loader.LoadDocumentData(documentId.Id);


            ExistingDebtorRefundBuilder builder;
            try {
                builder = new ExistingDebtorRefundBuilder(loader, financialStatementItem, debtorRefund);
            } catch (System.Exception) {
                return (null, null);
            }

            var builderModel = new BuilderModel(builder);

            // MatchToDocument marks this entry as linking to an existing refund, unlike the
            // CreateFromDocument entries for invoices and credit notes.
            return (
                new AddBuilderMenu(
                    AddDebtorRefundMatchBuilderMenuKey,
                    LocalizableMessageTranslator.Translate(builderModel.Caption),
                    "finreceivablesrepayment",
                    AddBuilderMenuType.MatchToDocument),
                builderModel);
        }
    }
}
