namespace Nortavex.Controls.Explorer.DesktopItemViews.MarketingAndSales
{
    /// <summary>
    /// The MySalesTargets desktop widget as the container hands it out (see Startup).
    /// </summary>
    public interface IMySalesTargetsDesktopItem : IDesktopItem<MySalesTargetsViewInfo>
    {
    }
}
