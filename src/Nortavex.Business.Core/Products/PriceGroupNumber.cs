/*
 * Each member's value equals its group number, from 1 to 5.
 */
namespace Nortavex.Business.Products
{
    public enum PriceGroupNumber
    {
        GroupOne = 1,
        GroupTwo = 2,
        GroupThree = 3,
        GroupFour = 4,
        GroupFive = 5
    }
}
