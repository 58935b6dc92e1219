namespace Nortavex.Controls.Explorer.NotificationCenter.Alerts
{
    /// <summary>
    /// The Alerts list of the notification center, initialised with its own view info.
    /// </summary>
    public interface IAlertsNotificationView : INotificationView<AlertsNotificationViewInfo>
    {
    }
}
