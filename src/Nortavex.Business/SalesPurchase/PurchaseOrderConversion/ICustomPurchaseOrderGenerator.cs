namespace Nortavex.Business.SalesPurchase.PurchaseOrderConversion
{
    /// <summary>A customer's own IPurchaseOrderGenerator that another part registers in the container; when one is
    /// registered, Startup serves IPurchaseOrderGenerator with it in place of the built-in one.</summary>
    public interface ICustomPurchaseOrderGenerator : IPurchaseOrderGenerator
    {
    }
}
