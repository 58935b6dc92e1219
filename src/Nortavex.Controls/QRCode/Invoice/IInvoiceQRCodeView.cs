namespace Nortavex.Controls.QRCode.Invoice
{
    /// <summary>
    /// The wizard that shows the QR codes of invoices, initialised with its model.
    /// </summary>
    public interface IInvoiceQRCodeView : IModalView<InvoiceQRCodeModelLayout, InvoiceQRCodeModelItem, InvoiceQRCodeModel>
    {
    }
}
