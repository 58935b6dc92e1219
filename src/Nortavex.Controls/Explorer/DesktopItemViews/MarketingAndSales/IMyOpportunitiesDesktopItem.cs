namespace Nortavex.Controls.Explorer.DesktopItemViews.MarketingAndSales
{
    /// <summary>
    /// The MyOpportunities desktop widget as the container hands it out (see Startup).
    /// </summary>
    public interface IMyOpportunitiesDesktopItem : IDesktopItem<MyOpportunitiesViewInfo>
    {
    }
}
