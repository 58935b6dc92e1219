namespace Nortavex.Business.SalesPurchase.PurchaseOrderConversion
{
    /// <summary>A customer's own IPurchaseOrderConversion that another part registers in the container; when one is
    /// registered, Startup serves IPurchaseOrderConversion with it in place of the built-in one.</summary>
    public interface ICustomPurchaseOrderConversion : IPurchaseOrderConversion
    {
    }
}
