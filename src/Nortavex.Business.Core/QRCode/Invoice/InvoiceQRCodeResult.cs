/*
 * Returns the generated invoice data together with an AggregateException that can gather several
 * failures.
 */
using System;
using System.Collections.Generic;

namespace Nortavex.Business.QRCode.Invoice
{
    public class InvoiceQRCodeResult
    {
        public ICollection<InvoiceInfo> Items { get; set; }

        public AggregateException Exception { get; set; }
    }
}
