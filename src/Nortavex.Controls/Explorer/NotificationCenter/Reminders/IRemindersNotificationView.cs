namespace Nortavex.Controls.Explorer.NotificationCenter.Reminders
{
    /// <summary>
    /// The Reminders list of the notification center, initialised with its own view info.
    /// </summary>
    public interface IRemindersNotificationView : INotificationView<RemindersNotificationViewInfo>
    {
    }
}
