namespace Nortavex.Business.SalesPurchase.PurchaseOrderConversion
{
    /// <summary>A customer's own IPurchaseOrderSourceDocumentLoader that another part registers in the container; when one is
    /// registered, Startup serves IPurchaseOrderSourceDocumentLoader with it in place of the built-in one.</summary>
    public interface ICustomPurchaseOrderConversionDataLoader : IPurchaseOrderSourceDocumentLoader
    {
    }
}
