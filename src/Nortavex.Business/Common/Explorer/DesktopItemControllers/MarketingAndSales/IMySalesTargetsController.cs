namespace Nortavex.Business.Common.Explorer.DesktopItemControllers.MarketingAndSales
{
    /// <summary>
    /// The service name under which Startup registers MySalesTargetsController.
    /// </summary>
    public interface IMySalesTargetsController
    {
    }
}
