namespace Nortavex.Business.Sales
{
    /// <summary>A customer's own ISalesDocumentReportController that another part registers in the container; when one is
    /// registered, Startup serves ISalesDocumentReportController with it in place of the built-in one.</summary>
    public interface ICustomSalesDocumentReportController : ISalesDocumentReportController
    {
    }
}
