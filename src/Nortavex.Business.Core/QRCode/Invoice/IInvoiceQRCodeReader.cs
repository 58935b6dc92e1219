using System.Threading.Tasks;

namespace Nortavex.Business.QRCode.Invoice
{
    /// <summary>
    /// Reads the QR-bill codes of a scanned document (a file path) into invoice data.
    /// </summary>
    public interface IInvoiceQRCodeReader
    {
        Task<InvoiceQRCodeResult> Read(string source);
    }
}
