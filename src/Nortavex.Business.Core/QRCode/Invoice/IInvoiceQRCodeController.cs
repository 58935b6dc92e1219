/*
 * Initialised with a business item; asynchronously builds a modal wizard view for invoices, with a
 * callback taking update info.
 */
using System.Threading.Tasks;
using OblaTec.BW2Browser.BusinessObjects;
using System.Collections.Generic;
using Nortavex.Controls;

namespace Nortavex.Business.QRCode.Invoice
{
    public interface IInvoiceQRCodeController
    {
        void Init(BusinessItem item);

        Task<IModalView> GetWizard(
            IEnumerable<InvoiceInfo> invoices,
            System.Action<UpdateInfo> updateAction);
    }
}
