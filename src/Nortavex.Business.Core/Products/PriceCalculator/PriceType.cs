/*
 * Account is 1 and Special follows as 2; 0 names no member.
 */
namespace Nortavex.Business.Products.PriceCalculator
{
    public enum PriceType
    {
        Account = 1,
        Special
    }
}
