/*
 * Rejects a batch of invoice updates when any affected interval of any invoice starts before
 * today, throwing a localizable exception that names the first such invoice in input order.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Linq;

#endregion Using Directives

namespace Nortavex.Business.Sales.Contracts
{
    public class ProhibitInvoicesInThePastValidation : IInvoiceValidation
    {
        #region Public Methods

        public void Assert(IEnumerable<ContractDebtorDocumentUpdate> affectedInvoices)
        {
            var pastInvoice = affectedInvoices
                .Where(affectedInvoice =>
                affectedInvoice.AffectedIntervals.Any(affectedInterval => affectedInterval.Start < DateTime.Today))
                .FirstOrDefault();

            if (pastInvoice != null)
            {
                LocalizableException exception = new LocalizableException("ContractVersionDateChangeAffectsInvoicesInThePast", "Dates of contract version cannot be changed due to invoice [{invoiceNumber}] for period starting on [{invoicePeriodStartDate:d}]");
                exception.LocalizableMessage.SetInt32("invoiceNumber", pastInvoice.Document.DocumentNumber);
                // The message reports the document's own period start, which need not be the
                // affected interval that failed the check.
                exception.LocalizableMessage.SetDateTime("invoicePeriodStartDate", pastInvoice.Document.Period.Start);

                throw exception;
            }
        }

        #endregion Public Methods
    }
}
