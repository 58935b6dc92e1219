namespace Nortavex.Connectivity.eBilling.Interfaces
{
    /// <summary>
    /// Builds the ZUGFeRD (CrossIndustryInvoice) XML of a sales invoice or credit note.
    /// </summary>
    public interface IZugFerdXmlGenerator
    {
        /// <param name="identifier">Written into the document as its first note.</param>
        byte[] GetInvoiceXML(long invoiceId, string identifier);
    }
}
