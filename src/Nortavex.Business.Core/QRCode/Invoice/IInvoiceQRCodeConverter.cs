/*
 * Converts one invoice's info into a sequence of strings.
 */
using System.Collections.Generic;

namespace Nortavex.Business.QRCode.Invoice
{
    public interface IInvoiceQRCodeConverter
    {
        IEnumerable<string> To(InvoiceInfo data);
    }
}
