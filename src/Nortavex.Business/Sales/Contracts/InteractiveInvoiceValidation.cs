/*
 * Asks the user to confirm a change that affects existing invoices. The check returns at once when
 * there are none. Otherwise ProhibitInvoicesInThePastValidation runs first, and then a Yes/No
 * question lists each invoice by number and period. Answering No throws
 * BW2CancelledByUserException, which stops the caller's operation.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Business.Sales.Contracts
{
    public class InteractiveInvoiceValidation : IInvoiceValidation
    {
        private BusinessItem BusinessItem { get; }

        public InteractiveInvoiceValidation(BusinessItem businessItem)
        {
            BusinessItem = businessItem;
        }

        public void Assert(IEnumerable<ContractDebtorDocumentUpdate> affectedInvoices)
        {
            if (!affectedInvoices.Any())
            {
                return;
            }

            var validationPastInvoices = new ProhibitInvoicesInThePastValidation();
            // Runs before the question, so a failure here happens without the user being asked.
            validationPastInvoices.Assert(affectedInvoices);

            // Each invoice becomes one translated line, and the lines are joined by newlines into
            // the single "invoices" placeholder.
            var affectedInvoiceNumbers = string.Join(System.Environment.NewLine, affectedInvoices.Select(affectedInvoice =>
            {
                var invoiceMessage = new LocalizableMessage("ContractVersionDateChangeAffectedInvoice", "Invoice [{invoiceNumber}] for period from [{invoicePeriodStartDate:d}] to [{invoicePeriodEndDate:d}]");
                invoiceMessage.SetInt32("invoiceNumber", affectedInvoice.Document.DocumentNumber);
                invoiceMessage.SetDateTime("invoicePeriodStartDate", affectedInvoice.Document.Period.Start);
                invoiceMessage.SetDateTime("invoicePeriodEndDate", affectedInvoice.Document.Period.End);
                return LocalizableMessageTranslator.Translate(invoiceMessage);
            }));
            var confirmationMessage = new LocalizableMessage("ContractVersionDateChangeAffectsInvoicesConfirm", "Change affect the following invoices: [{invoices}]. Press [Yes] to continue");
            confirmationMessage.SetString("invoices", affectedInvoiceNumbers);

            // Yes is passed as the default answer; only an explicit No cancels.
            if (BusinessItem.Ask<IInteractive>(YesNoResult.Yes, LocalizableMessageTranslator.Translate(confirmationMessage), "Prime", false, null, null) == YesNoResult.No)
            {
                throw new BW2CancelledByUserException("cancelled");
            }
        }
    }
}
