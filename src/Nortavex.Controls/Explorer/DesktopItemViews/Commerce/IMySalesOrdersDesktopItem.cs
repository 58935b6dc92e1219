namespace Nortavex.Controls.Explorer.DesktopItemViews.Commerce
{
    /// <summary>
    /// The MySalesOrders desktop widget as the container hands it out (see Startup).
    /// </summary>
    public interface IMySalesOrdersDesktopItem : IDesktopItem<MySalesOrdersViewInfo>
    {
    }
}
