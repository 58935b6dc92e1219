namespace Nortavex.Business.Common.Explorer.NotificationCenter.UserNotifications
{
    /// <summary>
    /// The service name under which Startup registers UserNotificationsNotificationItemController.
    /// </summary>
    public interface IUserNotificationsNotificationItemController
    {
    }
}
