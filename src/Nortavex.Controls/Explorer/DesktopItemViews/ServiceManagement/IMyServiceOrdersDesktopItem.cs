namespace Nortavex.Controls.Explorer.DesktopItemViews.ServiceManagement
{
    /// <summary>
    /// The MyServiceOrders desktop widget as the container hands it out (see Startup).
    /// </summary>
    public interface IMyServiceOrdersDesktopItem : IDesktopItem<MyServiceOrdersViewInfo>
    {
    }
}
