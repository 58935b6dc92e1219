namespace Nortavex.Business.Common.Explorer.DesktopItemControllers.MarketingAndSales
{
    /// <summary>
    /// The service name under which Startup registers MySalesQuotesController.
    /// </summary>
    public interface IMySalesQuotesController
    {
    }
}
