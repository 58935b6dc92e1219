namespace Nortavex.Business.Common.Explorer.DesktopItemControllers.Organizer
{
    /// <summary>
    /// The service name under which Startup registers MyCallsController.
    /// </summary>
    public interface IMyCallsController
    {
    }
}
