namespace Nortavex.Controls.Explorer.DesktopItemViews.MarketingAndSales
{
    /// <summary>
    /// The MySalesQuotes desktop widget as the container hands it out (see Startup).
    /// </summary>
    public interface IMySalesQuotesDesktopItem : IDesktopItem<MySalesQuotesViewInfo>
    {
    }
}
