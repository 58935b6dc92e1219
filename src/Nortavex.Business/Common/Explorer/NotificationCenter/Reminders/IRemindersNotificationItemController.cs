namespace Nortavex.Business.Common.Explorer.NotificationCenter.Reminders
{
    /// <summary>
    /// The service name under which Startup registers RemindersNotificationItemController.
    /// </summary>
    public interface IRemindersNotificationItemController
    {
    }
}
