namespace Nortavex.Business.Common.Explorer.DesktopItemControllers.Organizer
{
    /// <summary>
    /// The service name under which Startup registers MyTimeRecordsController.
    /// </summary>
    public interface IMyTimeRecordsController
    {
    }
}
