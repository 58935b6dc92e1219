/*
 * Writes the values for one generated contract invoice onto a target document. The caller sets the
 * source contract ID, invoice count, invoice date, period, placeholder service and optional
 * addresses. UpdateInvoice then applies them, replaces the period placeholders, resolves the
 * addresses and, when the document is an Invoice, sets its generated status.
 * ReplacePlaceholderService and Period must be set before UpdateInvoice is called.
 */
using System;

using OblaTec.BusinessSuite.Sales.Documents;
using OblaTec.BusinessSuite.SalesPurchaseBase.Documents;
using static Nortavex.Business.Constants;
using DocumentBase = OblaTec.BusinessSuite.SalesPurchaseBase.Documents.DocumentBase;

namespace Nortavex.Business.Sales.Contracts
{
    public class ContractToInvoiceConversionHandler
    {
        public long SourceDocumentId { get; set; }

        public int ActualInvoices { get; set; }

        public DateTime InvoiceDate { get; set; }

        public DateTimeInterval Period { get; set; }

        public ReplaceAbonnementPlaceholderService ReplacePlaceholderService { get; set; }

        public string AddressDocumentTo { get; set; }

        public string AddressDocumentCopyTo { get; set; }

        public void UpdateInvoice(DocumentBase tbi)
        {
            // A new debtor relation GUID is written on every call.
            tbi.Properties["SalesDocument_DebtorRelationGuid"].ManagedValue = Guid.NewGuid().ToString();
            tbi.Properties["SalesDocument_Abo_ActualInvoices"].ManagedValue = ActualInvoices;
            tbi.Properties["SalesDocument_Abo_SalesDocument_ID"].ManagedValue = SourceDocumentId;
            tbi.Properties["SalesDocument_Date"].ManagedValue = InvoiceDate;
            // Called with a forced refresh after SalesDocument_Date has been written, so the due
            // date is set against the new invoice date.
            tbi.SetDateDue(true);
            tbi.Properties["SalesDocument_Abo_DatePeriodStart"].ManagedValue = Period.Start;

            ReplacePlaceholderService.ReplaceItemAboPeriod(tbi);

            UpdateInvoiceAddresses(tbi);

            (tbi as Invoice)?.SetStatusForGeneratedInvoice();
        }

        private void UpdateInvoiceAddresses(DocumentBase tbi)
        {
            // Precedence: an explicit AddressDocumentTo wins, then any address already on the
            // document. Only an empty address is computed from account, contact and company site.
            var addressDocumentTo = tbi.Properties["SalesDocument_AddressDocumentTo"];

            if (!String.IsNullOrEmpty(this.AddressDocumentTo))
            {
                addressDocumentTo.ManagedValue = this.AddressDocumentTo;
            }
            else if (addressDocumentTo.IsEmpty)
            {
                long accountId = tbi.Properties["SalesDocument_Account_ID"].ValueAsInt64;
                long accountContactId = tbi.Properties["SalesDocument_AccountContact_ID"].ValueAsInt64;
                long companySiteId = tbi.Properties["SalesDocument_CompanySite_ID"].ValueAsInt64;

                // si not set, mimic the default behaviour:
                addressDocumentTo.ManagedValue = tbi.GetMailingAddress(accountId, accountContactId, companySiteId);
            }

            // Without an explicit copy-to address, the document's existing value is left
            // unchanged.
            if (!String.IsNullOrEmpty(this.AddressDocumentCopyTo))
            {
                tbi.Properties["SalesDocument_AddressDocumentCopyTo"].ManagedValue = this.AddressDocumentCopyTo;
            }
        }
    }
}
