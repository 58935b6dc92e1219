namespace Nortavex.Business.Sales.SupportRequestConversion
{
    /// <summary>A customer's own ISupportRequestSourceDocumentLoader that another part registers in the container; when one is
    /// registered, Startup serves ISupportRequestSourceDocumentLoader with it in place of the built-in one.</summary>
    public interface ICustomSupportRequestSourceDocumentLoader : ISupportRequestSourceDocumentLoader
    {
    }
}
