/*
 * Names three shop object kinds: customers, orders and product images.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop
{
    public enum ShopObjectType
    {
        Customers,
        Orders,
        ProductImages
    }
}
