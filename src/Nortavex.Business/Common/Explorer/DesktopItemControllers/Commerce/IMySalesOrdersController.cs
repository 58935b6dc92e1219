namespace Nortavex.Business.Common.Explorer.DesktopItemControllers.Commerce
{
    /// <summary>
    /// The service name under which Startup registers MySalesOrdersController.
    /// </summary>
    public interface IMySalesOrdersController
    {
    }
}
