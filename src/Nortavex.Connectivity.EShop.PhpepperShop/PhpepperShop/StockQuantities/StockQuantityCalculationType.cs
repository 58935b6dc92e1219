/*
 * Selects which stock quantity is calculated: available, forecasted or open-end forecasted.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.StockQuantities
{
    public enum StockQuantityCalculationType
    {
        Available,
        Forecasted,
        OpenEndForecasted
    }
}
