/*
 * Employee is 1 and Team 2; 0 names no member.
 */
namespace Nortavex.Business.Products.ServicePriceCalculator
{
    public enum ServicePriceType
    {
        Employee = 1,
        Team
    }
}
