namespace Nortavex.Controls.Explorer.NotificationCenter.UserNotifications
{
    /// <summary>
    /// The UserNotifications list of the notification center, initialised with its own view info.
    /// </summary>
    public interface IUserNotificationsNotificationView : INotificationView<UserNotificationsNotificationViewInfo>
    {
    }
}
