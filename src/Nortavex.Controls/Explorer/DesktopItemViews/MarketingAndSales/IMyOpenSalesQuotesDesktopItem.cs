namespace Nortavex.Controls.Explorer.DesktopItemViews.MarketingAndSales
{
    /// <summary>
    /// The MyOpenSalesQuotes desktop widget as the container hands it out (see Startup).
    /// </summary>
    public interface IMyOpenSalesQuotesDesktopItem : IDesktopItem<MyOpenSalesQuotesViewInfo>
    {
    }
}
