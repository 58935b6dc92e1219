namespace Nortavex.Business.Sales.SupportRequestConversion
{
    /// <summary>A customer's own ISupportRequestConversion that another part registers in the container; when one is
    /// registered, Startup serves ISupportRequestConversion with it in place of the built-in one.</summary>
    public interface ICustomSupportRequestConversion : ISupportRequestConversion
    {
    }
}
