namespace Nortavex.Connectivity.eBilling.Interfaces
{
    /// <summary>
    /// Builds the XML of an invoice in the format of the e-bill service provider.
    /// </summary>
    public interface IEBillInvoiceXMLGenerator
    {
        /// <param name="identifier">The provider identifier the invoice is sent under.</param>
        byte[] GetInvoiceXML(long InvoiceID, string identifier);
    }
}
