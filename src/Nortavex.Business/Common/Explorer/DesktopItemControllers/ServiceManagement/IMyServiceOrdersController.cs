namespace Nortavex.Business.Common.Explorer.DesktopItemControllers.ServiceManagement
{
    /// <summary>
    /// The service name under which Startup registers MyServiceOrdersController.
    /// </summary>
    public interface IMyServiceOrdersController
    {
    }
}
