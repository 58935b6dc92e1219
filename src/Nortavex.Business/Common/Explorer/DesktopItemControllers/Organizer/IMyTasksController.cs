namespace Nortavex.Business.Common.Explorer.DesktopItemControllers.Organizer
{
    /// <summary>
    /// The service name under which Startup registers MyTasksController.
    /// </summary>
    public interface IMyTasksController
    {
    }
}
