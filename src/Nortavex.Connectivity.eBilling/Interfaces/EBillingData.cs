/*
 * Holds one electronic invoice as plain settable properties: header values, the creditor's and
 * debtor's names, VAT number, bank details and addresses, and the lines in Rows. Nothing here
 * checks or computes values, so the totals agree with the rows only as far as whoever fills them
 * makes them.
 */
using System;
using System.Collections.Generic;

namespace Nortavex.Connectivity.eBilling.Interfaces
{
    /// <summary>
    /// The content of an electronic invoice: header, parties, payment and lines.
    /// </summary>
    public class EBillingData
    {
        public EBillingDocumentType DocumentType { get; set; }

        public string Number { get; set; }

        public DateTime DocumentDate { get; set; }

        public DateTime DateDue { get; set; }

        public string CurrencyCode { get; set; }

        /// <summary>Gross total.</summary>
        public decimal Amount { get; set; }

        public decimal AmountTax { get; set; }

        public string CreditorName { get; set; }

        public EbillingDataAddress CreditorAddress { get; set; }

        public string CreditorVatNumber { get; set; }

        public string CreditorIban { get; set; }

        public string CreditorBic { get; set; }

        public string CreditorClearingNumber { get; set; }

        public string DebtorName { get; set; }

        public EbillingDataAddress DebtorAddress { get; set; }

        /// <summary>
        /// Left null until assigned, since no constructor creates the list.
        /// </summary>
        public IList<EBillingDataRow> Rows { get; set; }
    }
}
