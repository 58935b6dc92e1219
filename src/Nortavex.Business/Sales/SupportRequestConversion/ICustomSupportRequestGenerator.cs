namespace Nortavex.Business.Sales.SupportRequestConversion
{
    /// <summary>A customer's own ISupportRequestGenerator that another part registers in the container; when one is
    /// registered, Startup serves ISupportRequestGenerator with it in place of the built-in one.</summary>
    public interface ICustomSupportRequestGenerator : ISupportRequestGenerator
    {
    }
}
