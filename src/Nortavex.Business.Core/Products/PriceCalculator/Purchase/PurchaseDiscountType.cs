/*
 * Purchase discount kinds: Product is 0, ProductGroup 1.
 */
namespace Nortavex.Business.Products.PriceCalculator.Purchase
{
    public enum PurchaseDiscountType
    {
        Product,
        ProductGroup
    }
}
