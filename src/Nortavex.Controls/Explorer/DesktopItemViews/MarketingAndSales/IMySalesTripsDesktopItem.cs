namespace Nortavex.Controls.Explorer.DesktopItemViews.MarketingAndSales
{
    /// <summary>
    /// The MySalesTrips desktop widget as the container hands it out (see Startup).
    /// </summary>
    public interface IMySalesTripsDesktopItem : IDesktopItem<MySalesTripsViewInfo>
    {
    }
}
