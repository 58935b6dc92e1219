/*
 * Sales discount kinds, implicitly numbered 0 to 3 in declaration order.
 */
namespace Nortavex.Business.Products.PriceCalculator.Sales
{
    public enum SalesDiscountType
    {
        ProductGroupCustomerGroup,
        CustomerGroup,
        Product,
        ProductGroup
    }
}
